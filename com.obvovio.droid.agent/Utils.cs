using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.NetworkInformation;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using Android.Graphics;
using Android.Graphics.Drawables;
using Android.OS;
using Android.Views;
using Android.Webkit;
using Android.Widget;
using BelroVan.Pcl.Dto;
using ICSharpCode.SharpZipLib.GZip;
using Newtonsoft.Json;
using Environment = System.Environment;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// Helpers shared by every screen: view states, JSON, hashes, files, small input dialogs, the
	/// requests every module builds the same way, images from the resource server and screen
	/// navigation.
	/// </summary>
	/// <summary>
	/// The JSON helpers of Utils in the form "obj.SerializeToString()" and
	/// "text.DeserializeFromString&lt;T&gt;()".
	/// </summary>
	public static class UtilsJson
	{
		public static string SerializeToString(this object o, Formatting formatting = Formatting.None)
		{
			return Utils.SerializeToString(o, formatting);
		}

		public static T DeserializeFromString<T>(this string s)
		{
			return Utils.DeserializeFromString<T>(s);
		}
	}

	public static class Utils
	{
		#region view states

		public static ViewStates ViewStateTrueVisibleFalseGone(this bool v)
		{
			return v ? ViewStates.Visible : ViewStates.Gone;
		}

		public static ViewStates ViewStateTrueVisibleFalseInvisible(this bool v)
		{
			return v ? ViewStates.Visible : ViewStates.Invisible;
		}

		/// <summary>
		/// The opposite of the given state: Visible gives Gone, anything else gives Visible.
		/// </summary>
		public static ViewStates ViewStateVisibleGoneGoneVisible(this ViewStates v)
		{
			return v == ViewStates.Visible ? ViewStates.Gone : ViewStates.Visible;
		}

		#endregion

		#region json, texto, hash

		public static string SerializeToString(object o, Formatting formatting = Formatting.None)
		{
			return JsonConvert.SerializeObject(o, formatting);
		}

		/// <summary>
		/// A null or empty text gives the type's default.
		/// </summary>
		public static T DeserializeFromString<T>(string s)
		{
			if (string.IsNullOrEmpty(s)) return default(T);
			return JsonConvert.DeserializeObject<T>(s);
		}

		/// <summary>
		/// Text asked for as a string comes back as it is (a setting saved as text), unless it is
		/// a JSON string in quotes, as the server sends one.
		/// </summary>
		public static object DeserializeFromString(string s, Type t)
		{
			if (string.IsNullOrEmpty(s)) return t.IsValueType ? Activator.CreateInstance(t) : null;
			if (t == typeof(string) && !s.StartsWith("\"")) return s;
			return JsonConvert.DeserializeObject(s, t);
		}

		/// <summary>
		/// Deep copy through JSON, so members JSON skips are not copied.
		/// </summary>
		public static T Clone<T>(this T o)
		{
			return DeserializeFromString<T>(SerializeToString(o));
		}

		/// <summary>
		/// Copy through JSON into another type with the same members, e.g. a list of a subclass
		/// into a list of its base.
		/// </summary>
		public static T Clone<T>(this object o)
		{
			return DeserializeFromString<T>(SerializeToString(o));
		}

		/// <summary>
		/// Marks an exception that is deliberately ignored.
		/// </summary>
		public static void Nada(this Exception ex)
		{
		}

		/// <summary>
		/// The text in pieces of at most n characters; an empty text gives no piece.
		/// </summary>
		public static List<string> SplitByLength(this string s, int n)
		{
			var r = new List<string>();
			for (int i = 0; i < (s ?? "").Length; i += n)
			{
				r.Add(s.Substring(i, Math.Min(n, s.Length - i)));
			}
			return r;
		}

		public static string Chr(int c)
		{
			return ((char)c).ToString();
		}

		/// <summary>
		/// MD5 of the UTF-8 text as 32 lower-case hex digits.
		/// </summary>
		public static string GerarMD5Hash(string s)
		{
			return Convert.ToHexString(MD5.HashData(Encoding.UTF8.GetBytes(s))).ToLower();
		}

		/// <summary>
		/// Breaks the text into lines of at most tam characters, at spaces where it can; a word
		/// longer than a line is cut. Line breaks already in the text are kept.
		/// </summary>
		public static List<string> QuebrarLinhas(string txt, int tam)
		{
			var r = new List<string>();
			foreach (var linha in txt.Replace("\r", "").Split('\n'))
			{
				var atual = "";
				foreach (var p in linha.Split(' '))
				{
					var palavra = p;
					while (palavra.Length > tam)
					{
						if (atual != "") { r.Add(atual); atual = ""; }
						r.Add(palavra.Substring(0, tam));
						palavra = palavra.Substring(tam);
					}
					if (atual == "") atual = palavra;
					else if (atual.Length + 1 + palavra.Length <= tam) atual += " " + palavra;
					else { r.Add(atual); atual = palavra; }
				}
				r.Add(atual);
			}
			return r;
		}

		/// <summary>
		/// Splits an event name such as "Flamengo x Vasco" into home and away; without a separator
		/// the whole name is the home side and the away side is empty.
		/// </summary>
		public static string[] GetCasaFora(string nome)
		{
			nome = nome ?? "";
			foreach (var sep in new[] { " x ", " X ", " vs ", " VS ", " - " })
			{
				var i = nome.IndexOf(sep);
				if (i >= 0)
				{
					return new[] { nome.Substring(0, i).Trim(), nome.Substring(i + sep.Length).Trim() };
				}
			}
			return new[] { nome.Trim(), "" };
		}

		/// <summary>
		/// The 13-digit locator as the agent types it, ####.####.#####.
		/// </summary>
		public static string GetMascaraLocalizador(this long localizador)
		{
			var s = localizador.ToString().PadLeft(13, '0');
			if (s.Length != 13) return s;
			return s.Substring(0, 4) + "." + s.Substring(4, 4) + "." + s.Substring(8);
		}

		/// <summary>
		/// Number format of a raffle's range: 000 for centenas, 0000 for milhares, 00000 for
		/// dezenas de milhar, 000000 for the million raffle.
		/// </summary>
		public static string GetRifaMAscara(Rifa.ENFaixa fx)
		{
			switch (fx)
			{
				case Rifa.ENFaixa.Centena:
					return "000";
				case Rifa.ENFaixa.DezenaMilhar:
					return "00000";
				case Rifa.ENFaixa.RifaMilhao:
					return "000000";
			}
			return "0000";
		}

		/// <summary>
		/// The list of nested parts a detail request asks for, as one path segment: the # marks are
		/// escaped so they reach the server instead of starting a URL fragment.
		/// </summary>
		public static string GetNested(string nested)
		{
			return Uri.EscapeDataString(nested);
		}

		/// <summary>
		/// Keeps only the digits of a phone number; with ddd, a number without area code gets none
		/// added, but a leading 0 or country code 55 is dropped so the number starts at the area code.
		/// </summary>
		public static string AjusteTelefone(string tel, bool ddd)
		{
			var s = new string((tel ?? "").Where(char.IsDigit).ToArray());
			if (ddd)
			{
				if (s.StartsWith("0")) s = s.Substring(1);
				if (s.StartsWith("55") && s.Length > 11) s = s.Substring(2);
			}
			return s;
		}

		/// <summary>
		/// Common network failures in Portuguese; any other message is returned unchanged.
		/// </summary>
		public static string TraduzirErro(string msg)
		{
			if (msg == null) return "";
			var m = msg.ToLower();
			string t = null;
			if (m.Contains("task was canceled") || m.Contains("timed out") || m.Contains("timeout")) t = "Tempo de resposta esgotado.";
			else if (m.Contains("name or service not known") || m.Contains("no such host") || m.Contains("name resolution")) t = "Servidor não encontrado.";
			else if (m.Contains("connection refused")) t = "Conexão recusada pelo servidor.";
			else if (m.Contains("network is unreachable")) t = "Rede inacessível.";
			else if (m.Contains("connection reset")) t = "Conexão interrompida.";
			// RestClient translates a server's message and then the failure that carries it: translated once.
			return t == null || msg.StartsWith(t) ? msg : t + Environment.NewLine + msg;
		}

		public static string HttpErroNome(HttpStatusCode sc)
		{
			string n;
			switch (sc)
			{
				case HttpStatusCode.BadRequest: n = "Requisição Inválida"; break;
				case HttpStatusCode.Unauthorized: n = "Não Autorizado"; break;
				case HttpStatusCode.Forbidden: n = "Acesso Negado"; break;
				case HttpStatusCode.NotFound: n = "Não Encontrado"; break;
				case HttpStatusCode.RequestTimeout: n = "Tempo Esgotado"; break;
				case HttpStatusCode.Conflict: n = "Conflito"; break;
				case HttpStatusCode.InternalServerError: n = "Erro Interno do Servidor"; break;
				case HttpStatusCode.BadGateway: n = "Gateway Inválido"; break;
				case HttpStatusCode.ServiceUnavailable: n = "Serviço Indisponível"; break;
				case HttpStatusCode.GatewayTimeout: n = "Tempo Esgotado no Gateway"; break;
				default: n = sc.ToString(); break;
			}
			return "Erro HTTP " + ((int)sc).ToString() + " - " + n;
		}

		/// <summary>
		/// The where clause as given; order and stamp are optional.
		/// </summary>
		public static QueryReq CriarQueryReq(string where, string order = "", string tstamp = "")
		{
			var q = new QueryReq();
			q.Where = where ?? "";
			q.Order = order ?? "";
			q.TStamp = tstamp ?? "";
			return q;
		}

		/// <summary>
		/// Decodes a Base64 text holding gzip-compressed UTF-8.
		/// </summary>
		public static string DeCompressSZip(string s)
		{
			using (var ms = new MemoryStream(Convert.FromBase64String(s)))
			using (var gz = new GZipInputStream(ms))
			using (var sr = new StreamReader(gz, Encoding.UTF8))
			{
				return sr.ReadToEnd();
			}
		}

		#endregion

		#region odds e eventos

		public static EventoOdd.ENEstadoOdd GetEstadoOdd(EventoOddRootWorkForce eop, bool validalive)
		{
			return BelroVan.Pcl.Dto.Utils.GetEstadoOdd(eop, validalive);
		}

		/// <summary>
		/// The incoming odd replaces the stored one. When its price moved, it records the direction,
		/// the old price and the time of the change so the cell can blink; otherwise it keeps what
		/// the stored one had.
		/// </summary>
		public static EventoOddRootWorkForce ResolveOdd(EventoOddRootWorkForce atual, EventoOddRootWorkForce nova)
		{
			if (nova.Co > atual.Co)
			{
				nova.Di = EventoOddRootWorkForce.ENDirecao.Aumento;
				nova.CoAnt = atual.Co;
				nova.CoAlt = DateTime.Now;
			}
			else if (nova.Co < atual.Co)
			{
				nova.Di = EventoOddRootWorkForce.ENDirecao.Reducao;
				nova.CoAnt = atual.Co;
				nova.CoAlt = DateTime.Now;
			}
			else
			{
				nova.Di = atual.Di;
				nova.CoAnt = atual.CoAnt;
				nova.CoAlt = atual.CoAlt;
			}
			return nova;
		}

		/// <summary>
		/// A new price for an odd already on the ticket: the old one and the time are kept and the
		/// direction set, so the slip can show the change.
		/// </summary>
		public static void AtualizarOdd(this EmitirApostaOddAux o, decimal cotacao)
		{
			if (cotacao == o.Cotacao) return;
			o.Di = cotacao > o.Cotacao ? EventoOddRootWorkForce.ENDirecao.Aumento : EventoOddRootWorkForce.ENDirecao.Reducao;
			o.CoAnt = o.Cotacao;
			o.CoAlt = DateTime.Now;
			o.Cotacao = cotacao;
		}

		/// <summary>
		/// Fills each tournament's category name (CNo, not sent by the server) from the categories
		/// of the same coverage.
		/// </summary>
		public static void Resolveww(List<ModalidadeEvento> modalidades)
		{
			if (modalidades == null) return;
			foreach (var m in modalidades)
			{
				foreach (var cob in new[] { m.CobPM, m.CobAV })
				{
					if (cob == null || cob.Torns == null) continue;
					foreach (var t in cob.Torns)
					{
						t.CNo = cob.Cats?.FirstOrDefault(c => c.CI == t.CI)?.No ?? "";
					}
				}
			}
		}

		#endregion

		#region requisicoes

		/// <summary>
		/// The device's last GPS fix; 0,0 when there is none.
		/// </summary>
		public static Localizacao CriarLocalizacao()
		{
			var l = new Localizacao();
			var loc = Contexto.MainActivity?.currentLocation;
			if (loc != null)
			{
				l.Latitude = loc.Latitude;
				l.Longitude = loc.Longitude;
			}
			return l;
		}

		public static CriarPingReq CriarPing()
		{
			var p = new CriarPingReq();
			p.Localizacao = CriarLocalizacao();
			return p;
		}

		public static Erro CriarErro(Exception ex)
		{
			var e = new Erro();
			e.Mensagem = ex.Message;
			e.Interno = ex.ToString();
			return e;
		}

		private static int UsuarioLogadoId()
		{
			try
			{
				if (Contexto.Ctx != null && Contexto.Ctx.HasUsuario) return Contexto.Ctx.AuthResp.Identidade.UsuarioId;
			}
			catch (Exception ex)
			{
				ex.Nada();
			}
			return 0;
		}

		/// <summary>
		/// Without a location the device's last fix is used.
		/// </summary>
		public static CriarLogReq CriarLogReq(string log, string tag, Localizacao loc = null, Erro erro = null)
		{
			var r = new CriarLogReq();
			r.Log = log ?? "";
			r.Tag = tag ?? "";
			r.Localizacao = loc ?? CriarLocalizacao();
			r.Erro = erro;
			r.UsuarioId = UsuarioLogadoId();
			return r;
		}

		public static CriarLogApostaReq CriarLogApostaReq(long apostaid, string log, string nsu)
		{
			var r = new CriarLogApostaReq();
			r.ApostaId = apostaid;
			r.Log = log ?? "";
			r.Nsu = nsu ?? "";
			r.UsuarioId = UsuarioLogadoId();
			return r;
		}

		#endregion

		#region dispositivo

		/// <summary>
		/// True while a debugger is attached: the developer's station, where the extra toasts and
		/// checks are wanted.
		/// </summary>
		public static bool ISDebugEstacao()
		{
			return System.Diagnostics.Debugger.IsAttached;
		}

		public static bool isOnline()
		{
			return NetworkInterface.GetIsNetworkAvailable();
		}

		/// <summary>
		/// Online flag and the network interfaces that are up, for the logs.
		/// </summary>
		public static string RedeResumo()
		{
			try
			{
				var ifs = NetworkInterface.GetAllNetworkInterfaces()
					.Where(x => x.OperationalStatus == OperationalStatus.Up && x.NetworkInterfaceType != NetworkInterfaceType.Loopback)
					.Select(x => x.Name + ":" + x.NetworkInterfaceType.ToString());
				return "[Rede Online:" + (isOnline() ? "S" : "N") + " " + string.Join(",", ifs) + "]";
			}
			catch (Exception ex)
			{
				return "[Rede:" + ex.Message + "]";
			}
		}

		/// <summary>
		/// An id made once for this installation and kept in the settings; with criar false and no
		/// id yet, an empty text is returned.
		/// </summary>
		public static string GetDispositivoId(bool criar)
		{
			var id = Contexto.Ctx.ConfigApp.Load("dispositivoid", "", true);
			if (id == "" && criar)
			{
				id = Guid.NewGuid().ToString("N");
				Contexto.Ctx.ConfigApp.Save("dispositivoid", id, true);
			}
			return id;
		}

		public static string GetSOVersao()
		{
			return Build.VERSION.Release;
		}

		/// <summary>
		/// True when no screen of the app is in front: the last screen shown has been paused or
		/// finished.
		/// </summary>
		public static bool isApplicationInTheBackground()
		{
			var a = Contexto.TopActivity;
			return a == null || a.IsFinishing || !a.HasWindowFocus;
		}

		public static int PxWidthTelax(decimal percentual)
		{
			return (int)(Contexto.MainActivity.Resources.DisplayMetrics.WidthPixels * percentual / 100);
		}

		public static int PxHeightTela(decimal percentual)
		{
			return (int)(Contexto.MainActivity.Resources.DisplayMetrics.HeightPixels * percentual / 100);
		}

		#endregion

		#region arquivos

		private static string CaminhoArq(string nome, Environment.SpecialFolder pasta)
		{
			return System.IO.Path.Combine(Environment.GetFolderPath(pasta), nome);
		}

		public static void SaveArq(string nome, string conteudo, Environment.SpecialFolder pasta)
		{
			File.WriteAllText(CaminhoArq(nome, pasta), conteudo ?? "");
		}

		/// <summary>
		/// The file's text, or def when there is no such file.
		/// </summary>
		public static string LoadArq(string nome, string def, Environment.SpecialFolder pasta)
		{
			var c = CaminhoArq(nome, pasta);
			return File.Exists(c) ? File.ReadAllText(c) : def;
		}

		public static void DeleteArq(string nome, Environment.SpecialFolder pasta)
		{
			var c = CaminhoArq(nome, pasta);
			if (File.Exists(c)) File.Delete(c);
		}

		/// <summary>
		/// The app's cache folder, where downloaded images are kept.
		/// </summary>
		private static string PastaCache()
		{
			return Android.App.Application.Context.CacheDir.AbsolutePath;
		}

		private static void LimparPasta(string pasta)
		{
			if (!Directory.Exists(pasta)) return;
			foreach (var f in Directory.GetFiles(pasta))
			{
				try { File.Delete(f); } catch (Exception ex) { ex.Nada(); }
			}
			foreach (var d in Directory.GetDirectories(pasta))
			{
				try { Directory.Delete(d, true); } catch (Exception ex) { ex.Nada(); }
			}
		}

		public static void ClearCacheDirectory()
		{
			LimparPasta(PastaCache());
		}

		/// <summary>
		/// Resets the app: the cache and the app's files (settings, logs, saved lists) are deleted
		/// and the app is closed, so it starts clean the next time.
		/// </summary>
		public static void ClearCacheAndroid()
		{
			ClearCacheDirectory();
			LimparPasta(Environment.GetFolderPath(Environment.SpecialFolder.Personal));
			CloseAllActivities(Contexto.MainActivity);
			Contexto.Ctx.Finalizar();
		}

		#endregion

		#region imagens

		/// <summary>
		/// Shows the image at url in iv, from the cache file arq when it was already downloaded.
		/// With conferirtag, a late download is shown only if iv's Tag is still arq (or unset), so a
		/// recycled row does not get another row's image.
		/// </summary>
		public static async Task DownloadImagex(string url, string arq, ImageView iv, bool conferirtag = false)
		{
			try
			{
				var c = await BaixarCache(url, arq);
				if (conferirtag && iv.Tag != null && iv.Tag.ToString() != arq) return;
				iv.SetImageBitmap(BitmapFactory.DecodeFile(c));
			}
			catch (Exception ex)
			{
				ex.Nada();
			}
		}

		private static async Task<string> BaixarCache(string url, string arq)
		{
			var c = System.IO.Path.Combine(PastaCache(), arq);
			if (!File.Exists(c))
			{
				using (var http = new HttpClient())
				{
					var b = await http.GetByteArrayAsync(url);
					File.WriteAllBytes(c, b);
				}
			}
			return c;
		}

		private static string UrlRecurso(string pasta, string arquivo, int largura)
		{
			return Contexto.Ctx.InitialApiResourceUrl + "/api/v1/resources/" + pasta + "/" + arquivo + "?apptoken=" + Contexto.AppToken + "&width=" + largura.ToString();
		}

		/// <summary>
		/// Loads an image of the resource server's folder into iv, at the given width.
		/// </summary>
		public static void ResolveAtualizarImageInImageView(ImageView iv, string pasta, string arquivo, int largura)
		{
			if (Contexto.Ctx.InitialApiResourceUrl == "") return;
			DownloadImagex(UrlRecurso(pasta, arquivo, largura), "cache_" + pasta.Replace("/", "_") + "_" + largura.ToString() + "_" + arquivo, iv);
		}

		/// <summary>
		/// Sets an image of the resource server's folder as the view's background.
		/// </summary>
		public static async Task ResolveAtualizarImageInViewBack(View v, string pasta, string arquivo, int largura)
		{
			try
			{
				if (Contexto.Ctx.InitialApiResourceUrl == "") return;
				var c = await BaixarCache(UrlRecurso(pasta, arquivo, largura), "cache_" + pasta.Replace("/", "_") + "_" + largura.ToString() + "_" + arquivo);
				v.Background = new BitmapDrawable(v.Resources, BitmapFactory.DecodeFile(c));
			}
			catch (Exception ex)
			{
				ex.Nada();
			}
		}

		/// <summary>
		/// Icon for a title bar: size and margins in dp, padding on every side.
		/// </summary>
		public static ImageView CreateImageView(Context ctx, int drawable, int largura, int altura, int padding = 0, int margemesquerda = 0, int margemdireita = 0)
		{
			var d = ctx.Resources.DisplayMetrics.Density;
			var iv = new ImageView(ctx);
			iv.SetImageResource(drawable);
			var lp = new LinearLayout.LayoutParams((int)(largura * d), (int)(altura * d));
			lp.SetMargins((int)(margemesquerda * d), 0, (int)(margemdireita * d), 0);
			iv.LayoutParameters = lp;
			var p = (int)(padding * d);
			iv.SetPadding(p, p, p, p);
			return iv;
		}

		/// <summary>
		/// Downloads each image (id, path on the app server) into the cache and offers them to the
		/// apps that can share images.
		/// </summary>
		public static async Task ShareImagesx(Activity act, Dictionary<string, string> imagens, string titulo, string texto = "")
		{
			var uris = new List<IParcelable>();
			foreach (var im in imagens)
			{
				var c = System.IO.Path.Combine(PastaCache(), "share_" + im.Key + ".png");
				await Contexto.Ctx.RestClient.DownloadFile(im.Value, c);
				uris.Add(Android.Net.Uri.FromFile(new Java.IO.File(c)));
			}
			var i = new Intent(Intent.ActionSendMultiple);
			i.SetType("image/png");
			i.PutParcelableArrayListExtra(Intent.ExtraStream, uris);
			i.PutExtra(Intent.ExtraSubject, titulo);
			if (!string.IsNullOrEmpty(texto)) i.PutExtra(Intent.ExtraText, texto);
			act.StartActivity(Intent.CreateChooser(i, titulo));
		}

		#endregion

		#region telas

		/// <summary>
		/// Opens the screen of type t. The extras are name, value pairs, each value kept as JSON
		/// (read back with GetObjeto); a name without a value is skipped. Without nova, a screen of
		/// that type already open is brought to the front instead of opening another.
		/// </summary>
		public static void ShowActivity(Activity act, Type t, bool nova = false, params object[] extras)
		{
			var i = new Intent(act, t);
			for (int k = 0; k + 1 < extras.Length; k += 2)
			{
				i.SetObjeto(extras[k].ToString(), extras[k + 1]);
			}
			if (!nova)
			{
				i.AddFlags(ActivityFlags.ReorderToFront);
			}
			act.StartActivity(i);
		}

		/// <summary>
		/// Closes every screen above the main one, which comes back to the front.
		/// </summary>
		public static void CloseAllActivitiesLessMain(MainActivity main)
		{
			var i = new Intent(main, typeof(MainActivity));
			i.AddFlags(ActivityFlags.ClearTop | ActivityFlags.SingleTop);
			main.StartActivity(i);
		}

		/// <summary>
		/// Closes every screen, the main one included.
		/// </summary>
		public static void CloseAllActivities(MainActivity main)
		{
			CloseAllActivitiesLessMain(main);
			main.Finish();
		}

		public static void ShowProgressDialog(string msg = "", bool pbvisi = true)
		{
			Contexto.TopActivity.ShowProgressDialog(msg, pbvisi);
		}

		public static void HideProgressDialog()
		{
			Contexto.TopActivity.HideProgressDialog();
		}

		/// <summary>
		/// Opens the address of an app update, for the system to download and install it.
		/// </summary>
		public static void UpdateApp(Activity act, string url)
		{
			act.StartActivity(new Intent(Intent.ActionView, Android.Net.Uri.Parse(url)));
		}

		/// <summary>
		/// A page of the web shown in a dialog over the screen.
		/// </summary>
		public static void OpenWebViewx(string url, string titulo, GActivity act)
		{
			var gd = new GDialog(act);
			var v = act.LayoutInflater.Inflate(Resource.Layout.dialogowebview, null);
			v.FindViewById<TextView>(Resource.Id.tvtitulo).Text = titulo;
			v.FindViewById<WebView>(Resource.Id.wv).LoadUrl(url);
			v.FindViewById<Button>(Resource.Id.btfechar).Click += (s, e) => { gd.Dismiss(); };
			gd.SetContentView(v);
			gd.Show(GravityFlags.Center, -1, -1, PxWidthTelax(96), PxHeightTela(90));
		}

		/// <summary>
		/// An image of the web over the whole screen; a tap closes it.
		/// </summary>
		public static void ShowPageFull(string urlimagem, GActivity act)
		{
			var gd = new GDialog(act);
			var v = act.LayoutInflater.Inflate(Resource.Layout.dialogoimagem, null);
			var iv = v.FindViewById<ImageView>(Resource.Id.iv);
			DownloadImagex(urlimagem, "cache_destaque_" + GerarMD5Hash(urlimagem), iv);
			iv.Click += (s, e) => { gd.Dismiss(); };
			gd.SetContentView(v);
			gd.Show(GravityFlags.Center, -1, -1, PxWidthTelax(100), PxHeightTela(100));
		}

		private static GDialog CriarPopup(GActivity act, string titulo, List<string> linhas, out ListView lv)
		{
			var gd = new GDialog(act);
			var v = act.LayoutInflater.Inflate(Resource.Layout.dialogopopup, null);
			v.FindViewById<TextView>(Resource.Id.tvtitulo).Text = titulo;
			lv = v.FindViewById<ListView>(Resource.Id.lv);
			lv.Adapter = new ArrayAdapter<string>(act, Resource.Layout.adp_text_view, linhas.ToArray());
			v.FindViewById<Button>(Resource.Id.btfechar).Click += (s, e) => { gd.Dismiss(); };
			gd.SetContentView(v);
			gd.SetCanceledOnTouchOutside(true);
			return gd;
		}

		/// <summary>
		/// A dialog listing the lines, with a button to close it.
		/// </summary>
		public static void ShowPopup(GActivity act, string titulo, List<string> linhas)
		{
			ListView lv;
			var gd = CriarPopup(act, titulo, linhas, out lv);
			gd.Show(GravityFlags.Center, -1, -1, PxWidthTelax(95), PxHeightTela(90));
		}

		/// <summary>
		/// Lists the printer models; the one chosen is saved for the printer and its row refreshed.
		/// </summary>
		internal static void ShowPopupModeloImpressora(GActivity act, string impressora, SelecionarImpressoraAdp adp)
		{
			var modelos = Enum.GetValues(typeof(Impressora.ENModelo)).Cast<Impressora.ENModelo>().ToList();
			ListView lv;
			var gd = CriarPopup(act, "Modelo da Impressora " + impressora, modelos.Select(x => x.ToString()).ToList(), out lv);
			lv.ItemClick += (s, e) =>
			{
				GPrinter.SaveModelo(impressora, modelos[e.Position]);
				adp.NotifyDataSetChanged();
				gd.Dismiss();
			};
			gd.Show(GravityFlags.Center, -1, -1, PxWidthTelax(90), -1);
		}

		/// <summary>
		/// The agency's account statement, for the agent's last movements.
		/// </summary>
		public static Task ShowUltimasTransacoes(GActivity act)
		{
			var ag = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia;
			ContaTesouraria.ShowExtrato(act, ag.ContaTesourariaId, ag.Nome);
			return Task.CompletedTask;
		}

		#endregion

		#region entrada de dados

		/// <summary>
		/// Dialog asking for one value: title, an optional note, the field and OK/Cancel. OK passes
		/// the typed text to ok, which returns false to keep the dialog open.
		/// </summary>
		private static void Informar(GActivity act, string titulo, string obs, string atual, bool senha, Func<string, bool> ok)
		{
			var gd = new GDialog(act);
			var v = act.LayoutInflater.Inflate(senha ? Resource.Layout.dialogoinformarsenha : Resource.Layout.dialogoinformarvalor, null);
			v.FindViewById<TextView>(Resource.Id.tvtitulo).Text = titulo;
			var tvobs = v.FindViewById<TextView>(Resource.Id.tvobs);
			tvobs.Text = obs ?? "";
			tvobs.Visibility = ViewStateTrueVisibleFalseGone(!string.IsNullOrEmpty(obs));
			var et = v.FindViewById<EditText>(Resource.Id.etvalor);
			et.Text = atual ?? "";
			v.FindViewById<Button>(Resource.Id.btok).Click += (s, e) =>
			{
				try
				{
					if (!ok(et.Text)) return;
					act.HideKeyBoard(et);
					gd.Dismiss();
				}
				catch (Exception ex)
				{
					GToast.Show(ex.Message, true);
				}
			};
			v.FindViewById<Button>(Resource.Id.btcancelar).Click += (s, e) =>
			{
				act.HideKeyBoard(et);
				gd.Dismiss();
			};
			gd.SetContentView(v);
			gd.Show(GravityFlags.Top | GravityFlags.CenterHorizontal, -1, 20, PxWidthTelax(90), -1);
			act.ShowKeyBoard(et);
		}

		/// <summary>
		/// Asks for the client's name or reference.
		/// </summary>
		public static void InformarCliente(Action<string> informou, GActivity act, string atual)
		{
			Informar(act, "Cliente", "", atual, false, x => { informou(x.Trim()); return true; });
		}

		public static void InformarObservacao(Action<string> informou, GActivity act, string atual)
		{
			Informar(act, "Observação", "", atual, false, x => { informou(x.Trim()); return true; });
		}

		/// <summary>
		/// Asks for an amount; the current one is shown to start with.
		/// </summary>
		public static void InformarValor(Action<decimal> informou, GActivity act, string titulo, decimal atual)
		{
			Informar(act, titulo, "", atual == 0 ? "" : atual.ToString("0.00"), false, x =>
			{
				var vl = x.ToDecimal();
				if (vl < 0) throw new Exception("Informe um valor positivo.");
				informou(vl);
				return true;
			});
		}

		/// <summary>
		/// Asks for a whole number between min and max (-1: no limit). An empty field passes -1.
		/// When validar is given, a number it refuses is reported and the dialog stays open.
		/// </summary>
		public static void InformarNumero(Action<long> informou, GActivity act, string titulo, long atual, long min, long max, Func<long, bool> validar = null)
		{
			Informar(act, titulo, "", atual == 0 ? "" : atual.ToString(), false, x =>
			{
				if (x.Trim() == "")
				{
					informou(-1);
					return true;
				}
				var n = x.Trim().ToInt64();
				if ((min != -1 && n < min) || (max != -1 && n > max))
				{
					throw new Exception("Informe um número" + (min != -1 ? " a partir de " + min.ToString() : "") + (max != -1 ? " até " + max.ToString() : "") + ".");
				}
				if (validar != null && !validar(n))
				{
					throw new Exception("Número " + n.ToString() + " não disponível.");
				}
				informou(n);
				return true;
			});
		}

		/// <summary>
		/// Asks for the user's password before going on: obs and the warning are shown above the
		/// field, and confirmado runs only when the password matches the one of the logon.
		/// </summary>
		public static void ConfimarSenha(GActivity act, Action confirmado, string obs, string aviso)
		{
			var txt = (obs ?? "") + ((!string.IsNullOrEmpty(obs) && !string.IsNullOrEmpty(aviso)) ? Environment.NewLine + Environment.NewLine : "") + (aviso ?? "");
			Informar(act, "Confirme com a sua Senha", txt, "", true, x =>
			{
				if (!Contexto.Ctx.SenhaConfere(x))
				{
					throw new Exception("Senha não confere.");
				}
				confirmado?.Invoke();
				return true;
			});
		}

		/// <summary>
		/// Password change: the current password, the new one twice. When obrigatoria the dialog
		/// cannot be dismissed and giving up logs the user out.
		/// </summary>
		public static void AlterarSenhax(GActivity act, string msg, bool obrigatoria)
		{
			var gd = new GDialog(act);
			var v = act.LayoutInflater.Inflate(Resource.Layout.dialogoalterarsenha, null);
			var tvobs = v.FindViewById<TextView>(Resource.Id.tvobs);
			tvobs.Text = msg ?? "";
			tvobs.Visibility = ViewStateTrueVisibleFalseGone(!string.IsNullOrEmpty(msg));
			var etatual = v.FindViewById<EditText>(Resource.Id.etsenhaatual);
			var etnova = v.FindViewById<EditText>(Resource.Id.etnovasenha);
			var etconf = v.FindViewById<EditText>(Resource.Id.etconfirmacao);
			v.FindViewById<Button>(Resource.Id.btok).Click += async (s, e) =>
			{
				try
				{
					if (etnova.Text.Length == 0) throw new Exception("Informe a nova senha.");
					if (etnova.Text != etconf.Text) throw new Exception("A confirmação não confere com a nova senha.");
					var req = new TrocarSenha2();
					req.LoginId = Contexto.Ctx.AuthResp.Identidade.LoginId;
					req.Senha2Atual = etatual.Text;
					req.NovaSenha2 = etnova.Text;
					act.ShowProgressDialog("Alterando a Senha", true);
					await Contexto.Ctx.RestClient.Post<TrocarSenha2>("api/v1/root/usuario/senha2", req);
					act.HideProgressDialog();
					Contexto.Ctx.SaveSenha(req.LoginId, req.NovaSenha2);
					Contexto.Ctx.ConfigApp.Save("senha", req.NovaSenha2, true);
					act.HideKeyBoard(etconf);
					gd.Dismiss();
					GDialog.ShowMessage(act, "Senha Alterada Com Sucesso", "Alterar Senha", "OK");
				}
				catch (Exception ex)
				{
					act.HideProgressDialog();
					GDialog.ShowErrorx(act, ex, "", "Alterar Senha", false);
				}
			};
			v.FindViewById<Button>(Resource.Id.btcancelar).Click += (s, e) =>
			{
				act.HideKeyBoard(etatual);
				gd.Dismiss();
				if (obrigatoria)
				{
					CloseAllActivitiesLessMain(Contexto.MainActivity);
					Contexto.Ctx.LogOutx();
				}
			};
			gd.SetContentView(v);
			gd.SetCancelable(!obrigatoria);
			gd.Show(GravityFlags.Top | GravityFlags.CenterHorizontal, -1, 20, PxWidthTelax(90), -1);
		}

		#endregion
	}
}
