using System;
using System.Collections.Generic;
using System.Linq;
using Android.Views;
using Android.Widget;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// What the number-game adapters read from a screen and its bet (Super 5, Super 6, Keno, Quina
	/// and Sena Zenvivik, Lotinha, Lotinha Zenvivik, Super Mania). The emission classes share no
	/// type, so each screen fills these with its own bet's members. Dezenasx gives null while the
	/// screen has no bet (after back).
	/// </summary>
	public class EmitirLoteriaTela
	{
		public GActivity Act;
		public Func<List<List<int>>> Dezenasx;
		public Func<List<int>> Preferidas;
		public Func<int, bool> UltimaDezena;
		public Action<int> SelecionarDezena;
		public Action<int> SelecionarPreferida;
		public Func<ExtracaoWorkForceAux, bool> ContemExtracao;
		public Action<ExtracaoWorkForceAux> SelecionarExtracao;
		public Action<int> SetSurpresinhas;
		public Func<decimal> VlApostaBruta;
		public Action<decimal> SetValorEspecie;
		public Action<GActivity> SolicitarConfirmacaox;

		public static Android.Graphics.Color CorForeSelecionada = Android.Graphics.Color.ParseColor("#ffffff");
		public static Android.Graphics.Color CorForeNaoSelecionada = Android.Graphics.Color.ParseColor("#1f1f1f");

		public bool TemAposta { get { return Dezenasx() != null; } }

		/// <summary>
		/// Paints a cell as chosen (green box, white text) or plain.
		/// </summary>
		public static void Pintar(View vborder, bool selecionada, params TextView[] tvs)
		{
			vborder.SetBackgroundResource(selecionada ? Resource.Drawable.bn_retangulo_com_borda_ativa_green : Resource.Drawable.bn_retangulo_com_borda_ativa);
			foreach (var tv in tvs)
			{
				tv.SetTextColor(selecionada ? CorForeSelecionada : CorForeNaoSelecionada);
			}
		}
	}

	class EmitirLoteriaViewHolder : Java.Lang.Object
	{
		public LinearLayout llroot;
		public View vborder;
		public TextView tv1;
		public TextView tv2;
		public object disp;
	}

	/// <summary>
	/// Number grid from Primeira to Ultima. A tap toggles the number in the current set; a long
	/// press toggles it as a favourite, which the quick picks keep.
	/// </summary>
	public class EmitirLoteriaDezenasAdp : BaseAdapter<int>
	{
		EmitirLoteriaTela Tela;
		public List<int> Itens = new List<int>();

		public EmitirLoteriaDezenasAdp(EmitirLoteriaTela tela, int primeira, int ultima)
		{
			Tela = tela;
			for (int i = primeira; i <= ultima; i++)
			{
				Itens.Add(i);
			}
		}

		public override long GetItemId(int position) { return position; }

		public override int this[int position] { get { return Itens[position]; } }

		public override int Count { get { return Itens.Count; } }

		public override View GetView(int position, View cview, ViewGroup parent)
		{
			var disp = this[position];
			EmitirLoteriaViewHolder vh;
			if (cview == null)
			{
				cview = Tela.Act.LayoutInflater.Inflate(Resource.Layout.bn_item_dezena, null);
				vh = new EmitirLoteriaViewHolder();
				vh.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
				vh.vborder = cview.FindViewById<View>(Resource.Id.vborder);
				vh.tv1 = cview.FindViewById<TextView>(Resource.Id.tvdezena);
				cview.FindViewById<TextView>(Resource.Id.tvfator).Visibility = ViewStates.Gone;
				// Handlers read the number through the tag, because a recycled view shows another
				// number later.
				var v = cview;
				vh.llroot.Click += (s, e) => Tela.SelecionarDezena((int)((EmitirLoteriaViewHolder)v.Tag).disp);
				vh.llroot.LongClick += (s, e) => Tela.SelecionarPreferida((int)((EmitirLoteriaViewHolder)v.Tag).disp);
				cview.Tag = vh;
			}
			vh = (EmitirLoteriaViewHolder)cview.Tag;
			vh.disp = disp;

			var dezenas = Tela.Dezenasx();
			var preferida = dezenas != null && Tela.Preferidas().Contains(disp);
			vh.tv1.Text = (preferida ? "[" : "") + disp.ToString("00") + (preferida ? "]" : "");
			if (dezenas != null && dezenas.Last().Contains(disp))
			{
				// The last picked number of a full set gets the bottom-border look.
				vh.vborder.SetBackgroundResource(Tela.UltimaDezena(disp) ? Resource.Drawable.bn_bottom_border_green : Resource.Drawable.bn_retangulo_com_borda_ativa_green);
				vh.tv1.SetTextColor(EmitirLoteriaTela.CorForeSelecionada);
			}
			else
			{
				EmitirLoteriaTela.Pintar(vh.vborder, false, vh.tv1);
			}
			return cview;
		}
	}

	/// <summary>
	/// The bet's number sets, one row each, numbers ascending with favourites in brackets.
	/// </summary>
	public class EmitirLoteriaApostasAdp : BaseAdapter<List<int>>
	{
		EmitirLoteriaTela Tela;

		public EmitirLoteriaApostasAdp(EmitirLoteriaTela tela)
		{
			Tela = tela;
		}

		public override long GetItemId(int position) { return position; }

		public override List<int> this[int position]
		{
			get { return Tela.TemAposta ? Tela.Dezenasx()[position] : new List<int>(); }
		}

		public override int Count
		{
			get { return Tela.TemAposta ? Tela.Dezenasx().Count : 0; }
		}

		public override View GetView(int position, View cview, ViewGroup parent)
		{
			var disp = this[position];
			if (cview == null)
			{
				cview = Tela.Act.LayoutInflater.Inflate(Resource.Layout.bn_item_aposta, null);
				var n = new EmitirLoteriaViewHolder();
				n.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
				n.tv1 = cview.FindViewById<TextView>(Resource.Id.tvaposta);
				cview.Tag = n;
			}
			var vh = (EmitirLoteriaViewHolder)cview.Tag;
			vh.disp = disp;
			var preferidas = Tela.TemAposta ? Tela.Preferidas() : new List<int>();
			vh.tv1.Text = string.Join("  ", disp.OrderBy(x => x).Select(nn => preferidas.Contains(nn) ? "[" + nn.ToString("00") + "]" : nn.ToString("00")));
			vh.tv1.SetTextColor(EmitirLoteriaTela.CorForeNaoSelecionada);
			vh.llroot.SetBackgroundResource(Resource.Drawable.bn_retangulo_com_borda_ativa);
			return cview;
		}
	}

	/// <summary>
	/// Open draws of the product, read live from the list Contexto keeps; a tap adds or removes
	/// the draw from the bet.
	/// </summary>
	public class EmitirLoteriaExtracoesAdp : BaseAdapter<ExtracaoWorkForceAux>
	{
		EmitirLoteriaTela Tela;
		Func<List<ExtracaoWorkForceAux>> Extracoes;

		public EmitirLoteriaExtracoesAdp(EmitirLoteriaTela tela, Func<List<ExtracaoWorkForceAux>> extracoes)
		{
			Tela = tela;
			Extracoes = extracoes;
		}

		public override long GetItemId(int position) { return position; }

		public override ExtracaoWorkForceAux this[int position] { get { return Extracoes()[position]; } }

		public override int Count { get { return Extracoes().Count; } }

		public override View GetView(int position, View cview, ViewGroup parent)
		{
			var disp = this[position];
			if (cview == null)
			{
				cview = Tela.Act.LayoutInflater.Inflate(Resource.Layout.bn_item_extracao, null);
				var n = new EmitirLoteriaViewHolder();
				n.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
				n.vborder = cview.FindViewById<View>(Resource.Id.vborder);
				n.tv1 = cview.FindViewById<TextView>(Resource.Id.tvdata);
				n.tv2 = cview.FindViewById<TextView>(Resource.Id.tvhora);
				var v = cview;
				n.llroot.Click += (s, e) => Tela.SelecionarExtracao((ExtracaoWorkForceAux)((EmitirLoteriaViewHolder)v.Tag).disp);
				cview.Tag = n;
			}
			var vh = (EmitirLoteriaViewHolder)cview.Tag;
			vh.disp = disp;
			vh.tv1.Text = disp.DL.ToString("dd/MM");
			vh.tv2.Text = disp.DL.ToString("HH:mm");
			EmitirLoteriaTela.Pintar(vh.vborder, Tela.TemAposta && Tela.ContemExtracao(disp), vh.tv1, vh.tv2);
			return cview;
		}
	}

	/// <summary>
	/// Quick-pick counts from 1 to 10; a tap fills that many random sets. The count the bet holds
	/// is highlighted.
	/// </summary>
	public class EmitirLoteriaSurpresinhasAdp : BaseAdapter<int>
	{
		EmitirLoteriaTela Tela;

		public EmitirLoteriaSurpresinhasAdp(EmitirLoteriaTela tela)
		{
			Tela = tela;
		}

		public override long GetItemId(int position) { return position; }

		public override int this[int position] { get { return position + 1; } }

		public override int Count { get { return 10; } }

		public override View GetView(int position, View cview, ViewGroup parent)
		{
			var item = this[position];
			if (cview == null)
			{
				cview = Tela.Act.LayoutInflater.Inflate(Resource.Layout.bn_item_surpresinha, null);
				var n = new EmitirLoteriaViewHolder();
				n.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
				n.vborder = cview.FindViewById<View>(Resource.Id.vborder);
				n.tv1 = cview.FindViewById<TextView>(Resource.Id.tvquantidade);
				n.tv2 = cview.FindViewById<TextView>(Resource.Id.tvlabel);
				var v = cview;
				n.llroot.Click += (s, e) => Tela.SetSurpresinhas((int)((EmitirLoteriaViewHolder)v.Tag).disp);
				cview.Tag = n;
			}
			var vh = (EmitirLoteriaViewHolder)cview.Tag;
			vh.disp = item;
			vh.tv1.Text = item.ToString("00");
			vh.tv2.Text = item == 1 ? "Aposta" : "Apostas";
			EmitirLoteriaTela.Pintar(vh.vborder, Tela.TemAposta && Tela.Dezenasx().Count == item, vh.tv1, vh.tv2);
			return cview;
		}
	}

	/// <summary>
	/// The product table's tiers (how many numbers a set holds), read live; a tap selects the
	/// tier. Shown in the quick-pick cell layout: the count and the word "Dezenas".
	/// </summary>
	public class EmitirLoteriaFaixasAdp<T> : BaseAdapter<T>
	{
		EmitirLoteriaTela Tela;
		Func<IList<T>> Faixas;
		Func<T, int> QtDezenas;
		Func<T, bool> Selecionada;
		Action<T> Selecionar;

		public EmitirLoteriaFaixasAdp(EmitirLoteriaTela tela, Func<IList<T>> faixas, Func<T, int> qtdezenas, Func<T, bool> selecionada, Action<T> selecionar)
		{
			Tela = tela;
			Faixas = faixas;
			QtDezenas = qtdezenas;
			Selecionada = selecionada;
			Selecionar = selecionar;
		}

		public override long GetItemId(int position) { return position; }

		public override T this[int position] { get { return Faixas()[position]; } }

		public override int Count { get { return Faixas().Count; } }

		public override View GetView(int position, View cview, ViewGroup parent)
		{
			var disp = this[position];
			if (cview == null)
			{
				cview = Tela.Act.LayoutInflater.Inflate(Resource.Layout.bn_item_surpresinha, null);
				var n = new EmitirLoteriaViewHolder();
				n.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
				n.vborder = cview.FindViewById<View>(Resource.Id.vborder);
				n.tv1 = cview.FindViewById<TextView>(Resource.Id.tvquantidade);
				n.tv2 = cview.FindViewById<TextView>(Resource.Id.tvlabel);
				var v = cview;
				n.llroot.Click += (s, e) => Selecionar((T)((EmitirLoteriaViewHolder)v.Tag).disp);
				cview.Tag = n;
			}
			var vh = (EmitirLoteriaViewHolder)cview.Tag;
			vh.disp = disp;
			vh.tv1.Text = QtDezenas(disp).ToString("00");
			vh.tv2.Text = "Dezenas";
			EmitirLoteriaTela.Pintar(vh.vborder, Tela.TemAposta && Selecionada(disp), vh.tv1, vh.tv2);
			return cview;
		}
	}
}
