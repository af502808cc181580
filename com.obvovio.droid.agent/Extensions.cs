/*
 * Static extension helpers for the agent app: raffle bet labels and icons driven by the logged-in
 * agent's setting, duplicate-check hashes for each bet and deposit request, string padding and
 * number parsing, Android dialog and orientation helpers, intent extra serialization, and QueryReq
 * clause builders. Each hash method joins request fields into one string in a fixed order and
 * passes it to GerarMD5Hash, so requests with equal fields in equal order give the same result.
 * The only outside state read is Ctx.PadraoAgenteLogado, read again on every label or icon call;
 * no fields are declared here.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using Android.Util;
using Android.Widget;
using Java.Text;
using Java.Util;
using BelroVan.Pcl.Dto;
using com.obvovio.droid.agent;
using static com.obvovio.droid.agent.Contexto;
using static com.obvovio.droid.agent.Utils;

namespace com.obvovio.droid.agent
{
	public static class Extensions
	{
		public static string GetLabel(this TipoAposta.ENTipo tipoAposta)
		{
			// PadraoRifaZoo falls back to 0 when no agent is logged in or the setting is null, and
			// 0 selects the "Show De" labels; any nonzero value selects the short labels.
			var padrao = Ctx.PadraoAgenteLogado?.PadraoRifaZoo ?? 0;
			switch (tipoAposta)
			{
				case TipoAposta.ENTipo.RD:
					return (padrao == 0) ? "Show De Dezena" : "Dezena";
				case TipoAposta.ENTipo.RC:
					return (padrao == 0) ? "Show De Centena" : "Centena";
				case TipoAposta.ENTipo.RM:
					return (padrao == 0) ? "Show De Milhar" : "Milhar";
				case TipoAposta.ENTipo.RG:
					return (padrao == 0) ? "Show De  Grupo" : "Grupo";
			}
			// Any bet type other than the four raffle types ignores the setting and takes its name
			// from TipoAposta.GetNome.
			return TipoAposta.GetNome(tipoAposta);
		}

		public static int GetIcon(this TipoAposta.ENTipo tipoAposta)
		{
			var padrao = Ctx.PadraoAgenteLogado?.PadraoRifaZoo ?? 0;
			switch (tipoAposta)
			{
				case TipoAposta.ENTipo.RD:
					return (padrao == 0) ? Resource.Drawable.rifa_dezena : Resource.Drawable.rifa_dezena_active;
				
				case TipoAposta.ENTipo.RC:
					return (padrao == 0) ? Resource.Drawable.rifa_centena : Resource.Drawable.rifa_centena_active;
				
				case TipoAposta.ENTipo.RM:
					return (padrao == 0) ? Resource.Drawable.rifa_milhar : Resource.Drawable.rifa_milhar_active;
				
				case TipoAposta.ENTipo.RG:
					return (padrao == 0) ? Resource.Drawable.rifa_grupo : Resource.Drawable.rifa_grupo_active;
			}
			// -1 is returned for any type without a raffle icon, so callers must check it before
			// using it as a drawable id.
			return -1;
		}

		public static List<GrupoOdd> GetOdds(this GrupoOdd grupo, List<GrupoOdd> all)
		{
			// All three fields must match; grupo itself is included when it is present in all, and
			// no match yields an empty list.
			return all.Where(x => x.ModalidadeId == grupo.ModalidadeId && x.Cobertura == grupo.Cobertura && x.SequenciaGrupo == grupo.SequenciaGrupo).ToList();
		}

		public static int GetQtColumns(this List<GrupoOdd> odds)
		{
			// Max throws on an empty list, so odds needs at least one entry; the result is the
			// highest SequenciaColuna, not a count of distinct columns.
			return odds.Max(x => x.SequenciaColuna);
		}

		public static string GetMD5DuplicidadeHash(this EmitirKenoReq e)
		{
			// Values are joined with no separator, e.g. AgenciaId 1 and AgenteId 23 give the same
			// prefix "123" as 12 and 3; VlApostaBruta is formatted with the current culture.
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.QtJogo.ToString() + e.VlApostaBruta.ToString();
			foreach (var extr in e.Extracoes)
			{
				// Extractions are appended in list order, so the same extractions in another order
				// give a different string.
				h += extr.ToString();
			}
			foreach (var sel in e.Selecoes)
			{
				// Selecoes is nested; every inner item is appended in order with no marker between
				// groups, flattening the structure.
				foreach (var s in sel)
				{
					h += s.ToString();
				}
			}
			return GerarMD5Hash(h);
		}

		public static string GetMD5DuplicidadeHash(this EmitirSuperManiaReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.QtJogo.ToString() + e.VlApostaBruta.ToString();
			foreach (var extr in e.Extracoes)
			{
				h += extr.ToString();
			}
			foreach (var sel in e.Selecoes)
			{
				foreach (var s in sel)
				{
					h += s.ToString();
				}
			}
			return GerarMD5Hash(h);
		}

		public static string GetMD5DuplicidadeHash(this EmitirLotinhaZenvivikReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.QtJogo.ToString() + e.VlApostaBruta.ToString();
			foreach (var extr in e.Extracoes)
			{
				h += extr.ToString();
			}
			foreach (var sel in e.Selecoes)
			{
				foreach (var s in sel)
				{
					h += s.ToString();
				}
			}
			return GerarMD5Hash(h);
		}

		public static string GetMD5DuplicidadeHash(this EmitirSuperRifaReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.QtJogo.ToString() + e.VlApostaBruta.ToString();
			foreach (var extr in e.Extracoes)
			{
				h += extr.ToString();
			}
			foreach (var sel in e.Selecoes)
			{
				// Each selection is appended whole through its own ToString, unlike the nested
				// loops of the Keno-style methods above.
				h += sel.ToString();
			}
			return GerarMD5Hash(h);
		}

		public static string GetMD5DuplicidadeHash(this EmitirBingoReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.QtJogo.ToString() + e.VlApostaBruta.ToString();
			// Only each round's ExtracaoId is taken from Rodadas, and QtJogo stands in for
			// selections.
			foreach (var r in e.Rodadas)
			{
				h += r.ExtracaoId.ToString();
			}
			return GerarMD5Hash(h);
		}

		public static string GetMD5DuplicidadeHash(this EmitirQuinaSorteReq e)
		{
			// FaixaSelecao takes the place that QtJogo has in the other lottery hashes.
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.FaixaSelecao.ToString() + e.VlApostaBruta.ToString();
			foreach (var extr in e.Extracoes)
			{
				h += extr.ToString();
			}
			foreach (var sel in e.Selecoes)
			{
				foreach (var s in sel)
				{
					h += s.ToString();
				}
			}
			return GerarMD5Hash(h);
		}

		public static string GetMD5DuplicidadeHash(this EmitirRifaDezenaReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.VlApostaBruta.ToString();
			foreach (var extr in e.Extracoes)
			{
				h += extr.ToString();
			}
			// Corridas sits between the extractions and the selections; the four raffle methods
			// that follow share this layout.
			h += e.Corridas;
			foreach (var sel in e.Selecoes)
			{
				h += sel.ToString();
			}
			return GerarMD5Hash(h);
		}

		public static string GetMD5DuplicidadeHash(this EmitirRifaGrupoReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.VlApostaBruta.ToString();
			foreach (var extr in e.Extracoes)
			{
				h += extr.ToString();
			}
			h += e.Corridas;
			foreach (var sel in e.Selecoes)
			{
				h += sel.ToString();
			}
			return GerarMD5Hash(h);
		}

		public static string GetMD5DuplicidadeHash(this EmitirRifaMilharReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.VlApostaBruta.ToString();
			foreach (var extr in e.Extracoes)
			{
				h += extr.ToString();
			}
			h += e.Corridas;
			foreach (var sel in e.Selecoes)
			{
				h += sel.ToString();
			}
			return GerarMD5Hash(h);
		}

		public static string GetMD5DuplicidadeHash(this EmitirRifaCentenaReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.VlApostaBruta.ToString();
			foreach (var extr in e.Extracoes)
			{
				h += extr.ToString();
			}
			h += e.Corridas;
			foreach (var sel in e.Selecoes)
			{
				h += sel.ToString();
			}
			return GerarMD5Hash(h);
		}

		public static string GetMD5DuplicidadeHash(this EmitirSenaSorteReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.FaixaSelecao.ToString() + e.VlApostaBruta.ToString();
			foreach (var extr in e.Extracoes)
			{
				h += extr.ToString();
			}
			foreach (var sel in e.Selecoes)
			{
				foreach (var s in sel)
				{
					h += s.ToString();
				}
			}
			return GerarMD5Hash(h);
		}

		public static string GetMD5DuplicidadeHash(this EmitirTimeCertoReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.VlApostaBruta.ToString();
			foreach (var extr in e.Extracoes)
			{
				h += extr.ToString();
			}
			foreach (var sel in e.Selecoes)
			{
				// Only each selection's Dezena contributes to the string.
				h += sel.Dezena.ToString();
			}
			return GerarMD5Hash(h);
		}

		public static List<decimal> GetListSharpDecimal(this string s,string sep="#")
		{
			// An empty string yields an empty list; null passes this check and then throws at
			// Substring.
			if (s == "")
				return new List<decimal>();
			// One leading and one trailing separator are trimmed, e.g. "#1#2.5#1#" becomes
			// "1#2.5#1".
			if (s.Substring(0, 1) == sep)
				s = s.Substring(1, s.Length - 1);
			if (s.Substring(s.Length - 1, 1) == sep)
				s = s.Substring(0, s.Length - 1);
			// Only the first character of sep splits; Distinct compares text before parsing, so
			// "1#1#2" gives [1, 2] while "1#1.0" keeps both. decimal.Parse uses the current
			// culture.
			return s.Split(sep.Substring(0, 1).ToCharArray()).Distinct().Select(x => decimal.Parse(x)).ToList();
		}

		public static string RemoveDiacritics(this string str)
		{
			if (str == null)
				return null;

			// FormD splits accented letters into a base letter plus combining marks; dropping the
			// NonSpacingMark characters and recomposing with FormC turns "ação" into "acao".
			var chars =
				from c in str.Normalize(NormalizationForm.FormD).ToCharArray()
				let uc = CharUnicodeInfo.GetUnicodeCategory(c)
				where uc != UnicodeCategory.NonSpacingMark
				select c;

			var cleanStr = new string(chars.ToArray()).Normalize(NormalizationForm.FormC);
			return cleanStr;
		}

		public static string ToSemAcento(this string tst)
		{
			// Same result as RemoveDiacritics, so null passes through as null.
			return tst.RemoveDiacritics();
		}

		public static void SetHeight(this ListView lv, int qtd, decimal fator)
		{
			// The first row is measured as a sample, so the adapter needs at least one item and
			// every row is taken to be that height.
			var c = lv.Adapter.GetView(0, null, lv);
			c.Measure(0, 0);
			// fator scales the sampled height, e.g. qtd 5, fator 1.1 and a 40 px row give 220 px.
			lv.LayoutParameters.Height = (int)(qtd * fator * c.MeasuredHeight);
			lv.RequestLayout();
		}

		public static string ToString(this decimal vl,string mascdifzero,string mascigzero)
		{
			// Zero picks mascigzero, any other value mascdifzero; this overload is reached only
			// when both masks are passed.
			if (vl == 0)
				return vl.ToString(mascigzero);
			return vl.ToString(mascdifzero);
		}

		public static decimal SeDebito(this decimal vl)
		{
			// Zero counts as a debit here and returns 0, which is also what SeCredito returns for
			// it.
			if (vl <= 0)
				return vl;
			return 0;
		}

		public static decimal SeCredito(this decimal vl)
		{
			if (vl > 0)
				return vl;
			return 0;
		}

		public static Boolean IsCredito(this decimal vl)
		{
			return (vl > 0);
		}

		public static string GetMD5DuplicidadeHash(this BelroVan.Pcl.Dto.EmitirApostaReq e)
		{
			// The odds count goes in before the odds, then each odd adds its Chave and Cotacao in
			// list order.
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.QtJogo.ToString() + e.Referencia + e.TxPremioCotado.ToString() + e.UsuarioId.ToString() + e.VlApostaBruta.ToString() + e.ModoOperacao.ToString() + e.Odds.Count.ToString();
			foreach (var g in e.Odds)
			{
				h += g.Chave + g.Cotacao.ToString();
			}
			return GerarMD5Hash(h);
		}

		public static string GetMD5DuplicidadeHash(this DepositoClienteReq e)
		{
			// Only agent, client, amount and user enter the string, so two deposits with equal
			// values for these give the same hash.
			var h = e.AgenteId.ToString() + e.ClienteId.ToString() + e.Valor.ToString() + e.UsuarioId.ToString();
			
			return GerarMD5Hash(h);
		}
		public static string GetMD5DuplicidadeHash(this DepositoFantasyReq e)
		{
			// Telefone takes the place that ClienteId has in the client deposit hash.
			var h = e.AgenteId.ToString() + e.Telefone + e.Valor.ToString() + e.UsuarioId.ToString();

			return GerarMD5Hash(h);
		}

		public static string GetMD5DuplicidadeHash(this EmitirBolaoReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.QtJogo.ToString() + e.Referencia + e.TxPremioCotado.ToString() + e.UsuarioId.ToString() + e.VlApostaBruta.ToString() + e.ModoOperacao.ToString()
				+ e.BolaoId.ToString() + e.Eventos.Count.ToString();
			foreach (var g in e.Eventos)
			{
				// Each event adds its id and both scores, in list order.
				h += g.EventoId.ToString() + g.PlacarCasa.ToString() + g.PlacarFora.ToString();
			}
			return GerarMD5Hash(h);
		}
		public static string GetMD5DuplicidadeHash(this EmitirQuininhaReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.FaixaSelecao.ToString() + e.VlApostaBruta.ToString();
			foreach (var extr in e.Extracoes)
			{
				h += extr.ToString();
			}
			foreach (var sel in e.Selecoes)
			{
				foreach (var s in sel)
				{
					h += s.ToString();
				}
			}
			return GerarMD5Hash(h);
		}
		public static string GetMD5DuplicidadeHash(this EmitirSeninhaReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.FaixaSelecao.ToString() + e.VlApostaBruta.ToString();
			foreach (var extr in e.Extracoes)
			{
				h += extr.ToString();
			}
			foreach (var sel in e.Selecoes)
			{
				foreach (var s in sel)
				{
					h += s.ToString();
				}
			}
			return GerarMD5Hash(h);
		}
		public static string GetMD5DuplicidadeHash(this EmitirLotinhaReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.FaixaSelecao.ToString() + e.VlApostaBruta.ToString();
			foreach (var extr in e.Extracoes)
			{
				h += extr.ToString();
			}
			foreach (var sel in e.Selecoes)
			{
				foreach (var s in sel)
				{
					h += s.ToString();
				}
			}
			return GerarMD5Hash(h);
		}

		public static string GetMD5DuplicidadeHash(this EmitirRifaReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.Selecao.Count.ToString() + e.VlApostaBruta.ToString();
			foreach (var g in e.Selecao)
			{
				// Items are appended through string concatenation after their count.
				h += g;
			}
			return GerarMD5Hash(h);
		}
		public static string GetMD5DuplicidadeHash(this EmitirBolaoDezenaReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.Selecao.Count.ToString() + e.VlApostaBruta.ToString()
				+ e.BolaoDezenaId.ToString();
			foreach (var g in e.Selecao)
			{
				h += g;
			}
			return GerarMD5Hash(h);
		}
		public static string GetMD5DuplicidadeHash(this EmitirBolaoDraleroReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.Selecoes.Count.ToString() + e.VlApostaBruta.ToString();
			// Selections come before extractions here, the reverse of the lottery hashes above.
			foreach (var g in e.Selecoes)
			{
				foreach (var i in g)
				{
					h += i.ToString();
				}
			}
			foreach (var g in e.Extracoes)
			{
				h += g.ToString();
			}
			return GerarMD5Hash(h);
		}
		public static string GetMD5DuplicidadeHash(this EmitirZooReq e)
		{
			var h = e.AgenciaId.ToString() + e.AgenteId.ToString() + e.ClienteId.ToString() + e.Referencia + e.UsuarioId.ToString() + e.ModoOperacao.ToString() + e.VlApostaBruta.ToString();
			foreach (var g in e.Extracoes)
			{
				h += g.ToString();
			}
			foreach (var g in e.Detalhes)
			{
				// Each detail adds its modality, Corridas, Selecao and number value, in list
				// order.
				h += g.ModalidadeZooId.ToString() + g.Corridas + g.Selecao + g.ValorNumero.ToString();
			}
			return GerarMD5Hash(h);
		}

		public static void Set80PorCento(this Android.App.AlertDialog ad, Android.App.Activity act)
		{
			// Both branches set 80% of the screen width and 70% of its height, e.g. a 1080x1920
			// display gives 864x1344.
			if (act.OrientacaoVerticalTrue())
			{
				DisplayMetrics displayMetrics = new DisplayMetrics();
				act.WindowManager.DefaultDisplay.GetMetrics(displayMetrics);
				ad.Window.SetLayout((Int32)(displayMetrics.WidthPixels * .8), (Int32)(displayMetrics.HeightPixels * .7));
			}
			else
			{
				DisplayMetrics displayMetrics = new DisplayMetrics();
				act.WindowManager.DefaultDisplay.GetMetrics(displayMetrics);
				ad.Window.SetLayout((Int32)(displayMetrics.WidthPixels * .8), (Int32)(displayMetrics.HeightPixels * .7));
			}
		}
		public static Boolean OrientacaoVerticalTrue(this Android.App.Activity act)
		{
			Android.Views.SurfaceOrientation rotation = act.WindowManager.DefaultDisplay.Rotation;
			// Only Rotation0 and Rotation180 count as vertical; Rotation90 and Rotation270 return
			// false.
			if (rotation == Android.Views.SurfaceOrientation.Rotation0 || rotation == Android.Views.SurfaceOrientation.Rotation180)
			{
				return true;
			}
			return false;
		}
		public static Android.Widget.Orientation OrientacaoVerticalVertical(this Android.App.Activity act)
		{
			Android.Views.SurfaceOrientation rotation = act.WindowManager.DefaultDisplay.Rotation;
			if (rotation == Android.Views.SurfaceOrientation.Rotation0 || rotation == Android.Views.SurfaceOrientation.Rotation180)
			{
				return Android.Widget.Orientation.Vertical;
			}
			return Android.Widget.Orientation.Horizontal;
		}

		public static Android.Widget.Orientation OrientacaoVerticalHorizontal(this Android.App.Activity act)
		{

			Android.Views.SurfaceOrientation rotation = act.WindowManager.DefaultDisplay.Rotation;
			// The inverse of OrientacaoVerticalVertical: Horizontal at rotations 0 and 180,
			// Vertical otherwise.
			if (rotation == Android.Views.SurfaceOrientation.Rotation0 || rotation == Android.Views.SurfaceOrientation.Rotation180)
			{
				return Android.Widget.Orientation.Horizontal;
			}
			return Android.Widget.Orientation.Vertical;
		}

		public static T GetObjeto<T>(this Android.App.Activity a, string par, T def)
		{
			// Keys are upper-cased here and in SetObjeto, so "cliente" and "CLIENTE" reach the
			// same extra.
			string c = a.Intent.GetStringExtra(par.ToUpper());
			if (c != null && c.Length > 0)
			{
				try
				{
					return DeserializeFromString<T>(c);
				}
				catch (Exception e2)
				{
					// A deserialization failure is shown in a dialog and def is returned instead
					// of an exception; a missing or empty extra returns def with no message.
					GDialog.ShowErrorx(a, e2, "erro Des " + par);
				}
			}
			return def;
		}

		public static void SetObjeto(this Android.Content.Intent i, string par, Object obj)
		{
			// The object is stored as a string extra, to be read back by GetObjeto with the same
			// key.
			i.PutExtra(par.ToUpper(), SerializeToString(obj));
		}

		public static decimal Abs(this decimal d)
		{
			if (d < 0)
				return d * -1; 
			return d;
		}

		public static string ToStringV(this DateTime d, string masc)
		{
			// Dates in 1970 or earlier, including default(DateTime), print as spaces as long as
			// the mask, e.g. "dd/MM/yy" gives eight spaces.
			if (d.Year <= 1970)
			{
				return "".Right(masc.Length, " ");
			}
			return d.ToString(masc);
		}

		public static string Sinal(this EventoTesouraria.ENTipo e)
		{
			switch (e)
			{
				case EventoTesouraria.ENTipo.Debito:
					return "-";
				case EventoTesouraria.ENTipo.Credito:
					return "+";
			}
			// Any type other than debit or credit yields "X".
			return "X";
		}

		public static string Capitalize(this System.Enum en)
		{
			if (en == null)
				return "";

			string s = en.ToString();

			string t = "";

			// A space goes before every uppercase letter, so "ContaCorrente" becomes " Conta
			// Corrente", leading space included.
			foreach (var i in s)
			{
				if (Char.IsUpper(i))
					t += " ";
				t += i.ToString();
			}

			return t;

		}

		public static string ToStringV(this decimal v, string masc)
		{
			if (v == 0) return "";
			return v.ToString(masc);
		}

		public static string GetD(this DateTime d, string hoje = "D")
		{
			// Today gives ""; other days give a day offset, e.g. two days ahead with the default
			// prefix gives "D+2". Future dates subtract from d itself, so noon two days ahead
			// gives "D+2.5".
			if (d.Date == DateTime.Now.Date)
				return "";
			if (d.Date > DateTime.Now.Date)
				return hoje + "+" + (d.Subtract(DateTime.Now.Date).TotalDays);

			return hoje + "-" + (DateTime.Now.Date.Subtract(d.Date).TotalDays);
		}

		public static string Ends(this string s, int t)
		{
			// Takes the last t characters; a shorter string comes back whole, e.g. "abc".Ends(5)
			// is "abc".
			if (s.Length < t)
				t = s.Length;

			return s.Substring(s.Length - t, t);
		}

		public static string Left(this string s, int t, string c = " ")
		{
			// Longer text is cut to its first t characters; shorter text is padded on the left
			// with c's first character, e.g. "42".Left(5, "0") gives "00042".
			if (s.Length >= t)
				return s.Substring(0, t);
			return s.PadLeft(t, c.ToCharArray()[0]);
		}

		public static string Right(this string s, int t, string c = " ")
		{
			// Keeps the first t characters like Left, but pads on the right, e.g. "ab".Right(4)
			// gives "ab  ".
			if (s.Length >= t)
				return s.Substring(0, t);
			return s.PadRight(t, c.ToCharArray()[0]);
		}

		public static string Center(this string stringToCenter, int totalLength)
		{
			// Half the spare width, rounded down, goes before the text and the rest after, e.g.
			// "ab" in 7 gives two spaces, "ab", three spaces.
			string result = stringToCenter.PadLeft(((totalLength - stringToCenter.Length) / 2) + stringToCenter.Length)
									.PadRight(totalLength);
			// Text longer than totalLength is left unchanged by the padding, so it is cut here.
			if (result.Length > totalLength)
				result = result.Substring(0, totalLength);

			return result;
		}

		public static string CenterString(this string stringToCenter, int totalLength)
		{
			// Same padding as Center but without the cut, so longer text comes back unchanged.
			return stringToCenter.PadLeft(((totalLength - stringToCenter.Length) / 2) + stringToCenter.Length)
					.PadRight(totalLength);
		}

		public static string ToSql(this DateTime d)
		{
			// In .NET custom formats "/" is replaced by the current culture's date separator.
			return "'" + d.ToString("yyyy/MM/dd") + "'";
		}

		public static string ToSqlBetween(this DateTime d, string cpo, DateTime final)
		{
			// Builds a half-open range: final plus one day with "<" keeps every time on the final
			// day, e.g. day 2 to day 5 gives ">= day 2" and "< day 6".
			return cpo + " >= '" + d.ToString("yyyy/MM/dd") + "' and " + cpo + " < '" + final.AddDays(1).ToString("yyyy/MM/dd") + "' ";
		}

		public static bool CheckURLValid(this string source)
		{
			System.Uri uriResult;
			// Only an absolute URI whose scheme is http passes.
			return (Uri.TryCreate (source, UriKind.Absolute, out uriResult) 
				&& uriResult.Scheme == Uri.UriSchemeHttp);
		}

		public static bool ContemUrl ( this Exception ex)
		{
			return ex.GetUrl() != "";
		}

		public static string GetUrl(this Exception ex)
		{
			try {
				// The marker must start after position 0, and the text up to the next "]" is
				// returned lower-cased, e.g. "Fail [url:abc] x" gives "abc".
				int p = ex.Message.ToLower ().IndexOf ("[url:");
				if (p > 0) {
					string url = ex.Message.ToLower ().Substring (p + 5, ex.Message.Length - p - 5);
					p = url.IndexOf ("]");
					url = url.Substring (0, p);

			
					return url;
				}
			} catch (Exception e) {
				GToast.Show ("erro Obtendo Url " + e.Message);
			}
			return "";
		}
		public static string GetMessageLessUrl(this Exception ex)
		{
			try {
				var s = ex.GetUrl ().ToLower ();
				// "[url:" is five characters and "]" one more, so removal starts five before the
				// url and spans its length plus six.
				var i = ex.Message.ToLower ().IndexOf (s) - 5;
				var l = s.Length + 6;
				var r = ex.Message.Remove (i, l);
				return r;


			} catch (Exception e) {
				// Any failure returns the message of the caught exception.
				return e.Message;
			}
		}

		public static string Capitalize(this String i)
		{


			System.Globalization.TextInfo textInfo = System.Globalization.CultureInfo.CurrentCulture.TextInfo;


			// Lower-casing first matters because ToTitleCase keeps all-uppercase words as they
			// are; this way "RUA NOVA" becomes "Rua Nova".
			return textInfo.ToTitleCase(i.ToLower());

		}

		public static void AddWhere(this QueryReq q, string w, string operador = "And")
		{
			// An empty clause is ignored; the first is stored bare and later ones are joined with
			// operador, e.g. "a=1" then "b=2" gives "a=1 And b=2". Where must not be null.
			if (w.Length == 0)
				return;
			if (q.Where.Length == 0)
				q.Where = w;
			else
				q.Where += " " + operador + " " + w;
		}
		public static void AddOrderAsc(this QueryReq q, string o)
		{
			// Fields are joined with " , ", e.g. "a" then "b" gives "a , b"; Order must not be
			// null.
			if (q.Order.Length == 0)
				q.Order = o;
			else
				q.Order += " , " + o;
		}
		public static void AddOrderDesc(this QueryReq q, string o)
		{
			// The first descending field carries a trailing space and later ones don't, e.g. "a"
			// then "b" gives "a Desc  , b Desc".
			if (q.Order.Length == 0)
				q.Order = o + " Desc ";
			else
				q.Order += " , " + o + " Desc";
		}
		public static Int64 ToInt64(this string t)
		{
			string err = "";
			try
			{
				// Empty text gives 0; any failure, null included, is rethrown as a plain Exception
				// carrying the original message.
				if (t.Length == 0)
					return 0;

				return Convert.ToInt64(t);

			}
			catch (Exception E1)
			{
				err = E1.Message;
			}

			if (!string.IsNullOrEmpty(err))
				throw new Exception("ero conv  valint " + err);

			return 0;
		}

		public static Double ToAbs(this Double t)
		{
			if (t < 0) return t * -1;
			return t;

		}

		public static Int32 ToInt(this string t)
		{
			string err = "";
			try
			{

				if (t.Length == 0)
					return 0;

				return Convert.ToInt32(t);

			}
			catch (Exception E1)
			{
				// Unlike ToInt64, null and whitespace-only text reach this catch and return 0
				// instead of throwing.
				if (string.IsNullOrWhiteSpace(t))
					return 0;
				if (string.IsNullOrEmpty(t))
					return 0;
				err = E1.Message;
			}

			if (!string.IsNullOrEmpty(err))
				throw new Exception("ero conv  valint " + err);

			return 0;
		}

		public static decimal ToDecimal(this string t)
		{

			try
			{
				if (t == null)
					return 0.00m;
				if (t.Length == 0)
					return 0.00m;

				// When a comma comes after position 0, dots are taken as thousands separators and
				// removed; any dot left then becomes a comma, so "1.234,5" and "1234.5" both reach
				// Convert as "1234,5", which needs the current culture's decimal separator to be a
				// comma.
				if (t.IndexOf(",") > 0)
				{
					t = t.Replace(".", "");
				}
				return Convert.ToDecimal(t.Replace(".", ","));
			}
			catch (Exception e1)
			{
				Utils.Nada(e1);
				// Any parse failure is rethrown with the input text in the message.
				throw new Exception("erro VConvertendo Tocdeciam  " + t);
			}

		}

	}
}
