/*
 * Lets the user pick which corridas a zoo bet detail covers and which extras it adds. A grid lists
 * each corrida of the detail's FaixaZoo, and a set of shortcut buttons fills in common choices.
 * Every handler edits only the shared EmitirZooDetalheAux: its Corridas string, which holds either
 * the chosen corrida characters in order or an "aoS"/"aoC" code, and its Add* flags. Each handler
 * then calls NotifyDataSetChanged, which redraws the grid and recomputes every button's visibility
 * and highlight from that state, so the screen always reflects the detail rather than any state
 * kept here.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Android.App;
using Android.OS;
using Android.Content.Res;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl;
using BelroVan.Pcl.Dto;
using Java.Util;
using Newtonsoft.Json;
using Android.Graphics;
using com.obvovio.droid.agent;

namespace com.obvovio.droid.agent
{
	public class ZooSelecionarCorridaAdp : BaseAdapter<string> {
		/// <summary>
		/// One single-character string per corrida of FaixaZoo.Corridas, in that order; grid
		/// positions index into it.
		/// </summary>
		public List<string> itens;
		/// <summary>
		/// Shared detail edited by every handler; its Corridas and Add* flags are the only
		/// selection state.
		/// </summary>
		private EmitirZooDetalheAux detalhe;
		private View v;
		private TextView tvheader;
		private GridView gv;
		private Button bt1corridas;
		private Button bt1a5corridas;
		private Button bttodascorridas;
		private Button btxaycorridas;
		private Button btzawcorridas;
		private Button bttodascompletas;
		private Button bttodassequenciais;
		private Button btaddseco;
		private LinearLayout lladdseco1a5corridas;
		private Button btaddseco1a5corridas;
		private Button btaddseco2a5corridas;
		private LinearLayout lladdsecotodascorridas;
		private Button btaddsecotodascorridas;
		private Button btaddseco2todascorridas;
		private LinearLayout lladdetc1;
		private Button btaddgrupo;
		private Button btaddpasse;
		private Button btaddpassevv;
		private Button btaddinvertido;
		
		/// <summary>
		/// Finds every widget inside v, sets itself as the grid's adapter and wires all handlers.
		/// The final NotifyDataSetChanged call gives the buttons their first visibility and
		/// colours.
		/// </summary>
		public ZooSelecionarCorridaAdp(GActivity act, EmitirZooDetalheAux det, View v) {
			detalhe = det;
			this.v = v;

			tvheader = this.v.FindViewById<TextView>(Resource.Id.textHeader);
			gv = this.v.FindViewById<GridView>(Resource.Id.gridView1);
			bt1corridas = this.v.FindViewById<Button>(Resource.Id.buttonEZCAdp1);
			bt1a5corridas = this.v.FindViewById<Button>(Resource.Id.buttonEZCAdp1a5);
			bttodascorridas = this.v.FindViewById<Button>(Resource.Id.buttonEZCAdptodascorridas);
			btxaycorridas = this.v.FindViewById<Button>(Resource.Id.buttonEZCAdpxaycorridas);
			btzawcorridas = this.v.FindViewById<Button>(Resource.Id.buttonEZCAdpzawcorridas);
			// The two range buttons keep their corridas in Tag, so one click handler can serve
			// both modalities. Outside DG and TG they get an empty Tag and are hidden by
			// NotifyDataSetChanged.
			if (detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.DG) {
				btxaycorridas.Text = "1 e 2";
				btxaycorridas.Tag = "12";
				btzawcorridas.Text = "4 e 5";
				btzawcorridas.Tag = "45";
			}else if (detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.TG) {
				btxaycorridas.Text = "1 a 3";
				btxaycorridas.Tag = "123";
				btzawcorridas.Text = "3 a 5";
				btzawcorridas.Tag = "345";
			}else{
				btxaycorridas.Tag = "";
				btzawcorridas.Tag = "";
			}
				
			bttodassequenciais = this.v.FindViewById<Button>(Resource.Id.buttonEZCAdptodassequenciais);
			bttodascompletas = this.v.FindViewById<Button>(Resource.Id.buttonEZCAdptodascompletas);
			btaddseco = this.v.FindViewById<Button>(Resource.Id.buttonEZCAdpseco);
			lladdseco1a5corridas = this.v.FindViewById<LinearLayout>(Resource.Id.linearLayoutEZCAdpseco1a5corridas);
			btaddseco1a5corridas = this.v.FindViewById<Button>(Resource.Id.buttonEZCAdpseco1a5);
			btaddseco2a5corridas = this.v.FindViewById<Button>(Resource.Id.buttonEZCAdpseco2a5);
			lladdsecotodascorridas = this.v.FindViewById<LinearLayout>(Resource.Id.linearLayoutEZCAdpsecotodas);
			btaddsecotodascorridas = this.v.FindViewById<Button>(Resource.Id.buttonEZCAdpsecotodas);
			btaddseco2todascorridas = this.v.FindViewById<Button>(Resource.Id.buttonEZCAdpseco2todas);
			lladdetc1 = this.v.FindViewById<LinearLayout>(Resource.Id.linearLayoutEZCAdpetc1);
			btaddgrupo = this.v.FindViewById<Button>(Resource.Id.buttonEZCAdpgrupo);
			btaddpasse = this.v.FindViewById<Button>(Resource.Id.buttonEZCAdppasse);
			btaddpassevv = this.v.FindViewById<Button>(Resource.Id.buttonEZCAdppassevv);
			btaddinvertido = this.v.FindViewById<Button>(Resource.Id.buttonEZCAdpinvertido);

			// The grid is shown only when the agent's table operates in Padrao mode.
			gv.Visibility = Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.Operacao == TabelaZoo.ENOperacao.Padrao);
			itens = new List<string> ();
			// Each corrida character becomes its own item, so FaixaZoo.Corridas "1234" yields the
			// items "1", "2", "3" and "4".
			foreach(var corrida in det.FaixaZoo.Corridas)itens.Add(((char)corrida).ToString());
			// This runs after itens is filled, because the grid starts asking for Count and views
			// as soon as it has an adapter.
			gv.Adapter=this;
			gv.ItemClick += (s, e) => {
				// A grid tap ends any "aoC"/"aoS" code, so individual corridas never mix with
				// those codes.
				if(detalhe.Corridas.StartsWith("aoC") || detalhe.Corridas.StartsWith("aoS"))detalhe.Corridas = "";
				// Toggles the tapped character: it is removed if present, otherwise appended.
				int idx = detalhe.Corridas.IndexOf(itens [e.Position]);
				if(idx >= 0)detalhe.Corridas = detalhe.Corridas.Remove(idx,1);
				else detalhe.Corridas += itens [e.Position];
				// Re-sorts so that '0' comes last and the rest come in ascending order. For
				// example, "03" plus a tap on "1" gives "031", which becomes "130". This keeps
				// Corridas comparable with FaixaZoo.Corridas and the fixed strings used by the
				// buttons.
				detalhe.Corridas = String.Concat(detalhe.Corridas.OrderBy(c => c.ToString() == "0" ? 1:0).ThenBy(d => d));
				NotifyDataSetChanged();
			};
			// Toggles a selection of only corrida "1"; assigning it replaces any previous choice,
			// including a code.
			bt1corridas.Click += (s, e) => {
				if(detalhe.Corridas == "1")detalhe.Corridas = "";
				else detalhe.Corridas = "1";
				detalhe.Corridas = String.Concat(detalhe.Corridas.OrderBy(c => c.ToString() == "0" ? 2:1).ThenBy(d => d));
				NotifyDataSetChanged();
			};
			// Toggles the fixed range "12345". A second click on an exact match clears the
			// selection.
			bt1a5corridas.Click += (s, e) => {
				if(detalhe.Corridas.StartsWith("aoC") || detalhe.Corridas.StartsWith("aoS"))detalhe.Corridas = "";
				if(detalhe.Corridas == "12345")detalhe.Corridas = "";
				else detalhe.Corridas = "12345";
				detalhe.Corridas = String.Concat(detalhe.Corridas.OrderBy(c => c.ToString() == "0" ? 2:1).ThenBy(d => d));
				NotifyDataSetChanged();
			};
			// Toggles every corrida of the range. The equality test relies on the sorted order
			// that the other handlers keep.
			bttodascorridas.Click += (s, e) => {
				if(detalhe.Corridas.StartsWith("aoC") || detalhe.Corridas.StartsWith("aoS"))detalhe.Corridas = "";
				if(detalhe.Corridas == detalhe.FaixaZoo.Corridas)detalhe.Corridas = "";
				else detalhe.Corridas = detalhe.FaixaZoo.Corridas;
				detalhe.Corridas = String.Concat(detalhe.Corridas.OrderBy(c => c.ToString() == "0" ? 2:1).ThenBy(d => d));
				NotifyDataSetChanged();
			};
			// Uses the Tag set in the constructor, for example "12" for DG or "123" for TG. Tags
			// are already in order, so no re-sort is needed.
			btxaycorridas.Click += (s, e) => {
				string corridas = ((Button)s).Tag.ToString();
				if(detalhe.Corridas.StartsWith("aoC") || detalhe.Corridas.StartsWith("aoS"))detalhe.Corridas = "";
				if(detalhe.Corridas == corridas)detalhe.Corridas = "";
				else detalhe.Corridas = corridas;
				NotifyDataSetChanged();
			};
			btzawcorridas.Click += (s, e) => {
				string corridas = ((Button)s).Tag.ToString();
				if(detalhe.Corridas.StartsWith("aoC") || detalhe.Corridas.StartsWith("aoS"))detalhe.Corridas = "";
				if(detalhe.Corridas == corridas)detalhe.Corridas = "";
				else detalhe.Corridas = corridas;
				NotifyDataSetChanged();
			};
			// Replaces the selection with "aoS" followed by the range length (a 10-corrida range
			// gives "aoS10"), or clears it if that code is already set.
			bttodassequenciais.Click += (s, e) => {
				if(detalhe.Corridas.StartsWith("aoS"))detalhe.Corridas = "";
				else detalhe.Corridas = "aoS"+det.FaixaZoo.Corridas.Length;
				NotifyDataSetChanged();
			};
			// Works like the sequential code, but with the "aoC" prefix. NotifyDataSetChanged also
			// triggers this click for DG/TG when all corridas are picked.
			bttodascompletas.Click += (s, e) => {
				if(detalhe.Corridas.StartsWith("aoC"))detalhe.Corridas = "";
				else detalhe.Corridas = "aoC"+det.FaixaZoo.Corridas.Length;
				NotifyDataSetChanged();
			};
			// Toggles only the seco flag and leaves Corridas unchanged.
			btaddseco.Click += (s, e) => {
				detalhe.AddSeco = ! detalhe.AddSeco;
				NotifyDataSetChanged();
			};
			// Sets seco and "12345" together. Both are cleared only when both already match, so a
			// click while just one matches turns the combination on.
			btaddseco1a5corridas.Click += (s, e) => {
				if(detalhe.AddSeco && detalhe.Corridas == "12345"){detalhe.AddSeco = false;detalhe.Corridas = "";}
				else {detalhe.AddSeco = true;detalhe.Corridas = "12345";}
				detalhe.Corridas = String.Concat(detalhe.Corridas.OrderBy(c => c.ToString() == "0" ? 2:1).ThenBy(d => d));
				NotifyDataSetChanged();
			};
			// Works the same way, with "2345" instead of "12345".
			btaddseco2a5corridas.Click += (s, e) => {
				if(detalhe.AddSeco && detalhe.Corridas == "2345"){detalhe.AddSeco = false;detalhe.Corridas = "";}
				else {detalhe.AddSeco = true;detalhe.Corridas = "2345";}
				detalhe.Corridas = String.Concat(detalhe.Corridas.OrderBy(c => c.ToString() == "0" ? 2:1).ThenBy(d => d));
				NotifyDataSetChanged();
			};
			// Pairs seco with the whole range, turning both off together when both already match.
			btaddsecotodascorridas.Click += (s, e) => {
				if(detalhe.AddSeco && detalhe.Corridas == detalhe.FaixaZoo.Corridas){detalhe.AddSeco = false;detalhe.Corridas = "";}
				else {detalhe.AddSeco = true;detalhe.Corridas = detalhe.FaixaZoo.Corridas;}
				detalhe.Corridas = String.Concat(detalhe.Corridas.OrderBy(c => c.ToString() == "0" ? 2:1).ThenBy(d => d));
				NotifyDataSetChanged();
			};
			// Selects every corrida except the first character of FaixaZoo.Corridas, together with
			// seco.
			btaddseco2todascorridas.Click += (s, e) => {
				if(detalhe.AddSeco && detalhe.Corridas == detalhe.FaixaZoo.Corridas){detalhe.AddSeco = false;detalhe.Corridas = "";}
				else {detalhe.AddSeco = true;detalhe.Corridas = detalhe.FaixaZoo.Corridas.Substring(1);}
				detalhe.Corridas = String.Concat(detalhe.Corridas.OrderBy(c => c.ToString() == "0" ? 2:1).ThenBy(d => d));
				NotifyDataSetChanged();
			};
			btaddgrupo.Click += (s, e) => {
				detalhe.AddGrupo = ! detalhe.AddGrupo;
				NotifyDataSetChanged();
			};
			// Passe and PasseVV exclude each other: each handler clears the other flag before
			// toggling its own.
			btaddpasse.Click += (s, e) => {
				detalhe.AddPasseVV = false;
				detalhe.AddPasse = ! detalhe.AddPasse;
				NotifyDataSetChanged();
			};
			btaddpassevv.Click += (s, e) => {
				detalhe.AddPasse = false;
				detalhe.AddPasseVV = ! detalhe.AddPasseVV;
				NotifyDataSetChanged();
			};
			btaddinvertido.Click += (s, e) => {
				detalhe.AddInvertido = ! detalhe.AddInvertido;
				NotifyDataSetChanged();
			};
			NotifyDataSetChanged();
		}
		/// <summary>
		/// An item's id is simply its position in itens.
		/// </summary>
		public override long GetItemId(int position) { return position;}
		public override string this[int position] { get{return itens [position];}}
		public override int Count {get{return itens.Count();}}
		/// <summary>
		/// Reuses the recycled cell when one is given and inflates a new one otherwise. A cell is
		/// highlighted when its character occurs anywhere in detalhe.Corridas.
		/// </summary>
		public override View GetView (int position, View cview, ViewGroup parent) {
			var item = itens [position];
			if (cview == null) cview = EmitirZooAct.Current.LayoutInflater.Inflate (Resource.Layout.Corrida_Item, null);
			TextView tv = cview.FindViewById<TextView> (Resource.Id.textView1);
			tv.Text = ModalidadeZoo.GetCorridaLabel (item);
			if (detalhe.Corridas.Contains(item)) {
				cview.SetBackgroundResource (Resource.Drawable.redbutton_cell);
				tv.SetTextColor (EmitirZooAct.CorForeSelecionado);
			} else {
				cview.SetBackgroundResource (Resource.Drawable.clearbutton_cell);
				tv.SetTextColor (EmitirZooAct.CorForeNaoSelecionado);
			}
			return cview;
		}
		/// <summary>
		/// Runs the base refresh so the grid redraws, then derives each button's visibility from
		/// the table operation, the modality and the range, and derives its highlight from detalhe.
		/// Handlers and the constructor call it after every change.
		/// </summary>
		public override void NotifyDataSetChanged ()
		{
			base.NotifyDataSetChanged ();

			// The single-corrida button appears only in Alternativa operation.
			bt1corridas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.Operacao == TabelaZoo.ENOperacao.Alternativa);
			CorBotao(bt1corridas, detalhe.Corridas == "1");
			// Shown only outside DG/TG and only when the range has more than five corridas, since
			// "12345" would otherwise cover at least the whole range.
			bt1a5corridas.Visibility = Utils.ViewStateTrueVisibleFalseGone(detalhe.ModalidadeZooId != ModalidadeZoo.ENModalidadeZoo.DG && detalhe.ModalidadeZooId != ModalidadeZoo.ENModalidadeZoo.TG && detalhe.FaixaZoo.Corridas.Length > 5);
			CorBotao(bt1a5corridas, detalhe.Corridas == "12345");
			bttodascorridas.Visibility = Utils.ViewStateTrueVisibleFalseGone(detalhe.ModalidadeZooId != ModalidadeZoo.ENModalidadeZoo.DG && detalhe.ModalidadeZooId != ModalidadeZoo.ENModalidadeZoo.TG);
			// The label names the last corrida of the range, for example "1º ao 10º".
			bttodascorridas.Text = "1º ao " + detalhe.FaixaZoo.getLastCorrida () + "º";
			CorBotao(bttodascorridas, detalhe.Corridas == detalhe.FaixaZoo.Corridas);
			btxaycorridas.Visibility = Utils.ViewStateTrueVisibleFalseGone(detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.DG || detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.TG);
			CorBotao(btxaycorridas, detalhe.Corridas == btxaycorridas.Tag.ToString());
			btzawcorridas.Visibility = Utils.ViewStateTrueVisibleFalseGone(detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.DG || detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.TG);
			CorBotao(btzawcorridas, detalhe.Corridas == btzawcorridas.Tag.ToString());
			bttodassequenciais.Visibility = Utils.ViewStateTrueVisibleFalseGone(detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.DG || detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.TG);
			bttodascompletas.Visibility = Utils.ViewStateTrueVisibleFalseGone(detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.DG || detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.TG);
			CorBotao(bttodassequenciais,detalhe.Corridas.StartsWith("aoS"));
			CorBotao(bttodascompletas,detalhe.Corridas.StartsWith("aoC"));
			// Every seco button needs Padrao operation and a range that allows seco. The 1-to-5
			// variants also need more than five corridas.
			btaddseco.Visibility = Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.Operacao == TabelaZoo.ENOperacao.Padrao && detalhe.FaixaZoo.PermiteSeco);
			CorBotao(btaddseco,detalhe.AddSeco);
			btaddseco1a5corridas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.Operacao == TabelaZoo.ENOperacao.Padrao && detalhe.FaixaZoo.PermiteSeco && detalhe.FaixaZoo.Corridas.Length > 5);
			CorBotao(btaddseco1a5corridas,detalhe.AddSeco && detalhe.Corridas == "12345");
			btaddseco2a5corridas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.Operacao == TabelaZoo.ENOperacao.Padrao && detalhe.FaixaZoo.PermiteSeco && detalhe.FaixaZoo.Corridas.Length > 5);
			CorBotao(btaddseco2a5corridas,detalhe.AddSeco && detalhe.Corridas == "2345");
			lladdseco1a5corridas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.Operacao == TabelaZoo.ENOperacao.Padrao && (btaddseco2a5corridas.Visibility == ViewStates.Visible || btaddseco2a5corridas.Visibility == ViewStates.Visible));
			btaddsecotodascorridas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.Operacao == TabelaZoo.ENOperacao.Padrao && detalhe.FaixaZoo.PermiteSeco);
			btaddsecotodascorridas.Text = "Seco + 1º ao " + detalhe.FaixaZoo.getLastCorrida () + "º";
			CorBotao(btaddsecotodascorridas,detalhe.AddSeco && detalhe.Corridas == detalhe.FaixaZoo.Corridas);
			btaddseco2todascorridas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.Operacao == TabelaZoo.ENOperacao.Padrao && detalhe.FaixaZoo.PermiteSeco);
			btaddseco2todascorridas.Text = "Seco + 2º ao " + detalhe.FaixaZoo.getLastCorrida () + "º";
			CorBotao(btaddseco2todascorridas,detalhe.AddSeco && detalhe.Corridas == detalhe.FaixaZoo.Corridas.Substring(1));
			// Invertido is offered only for the M, C and MC modalities in Padrao operation.
			btaddinvertido.Visibility = Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.Operacao == TabelaZoo.ENOperacao.Padrao && (detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.M || detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.C || detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.MC));
			CorBotao(btaddinvertido,detalhe.AddInvertido);
			// Each container row is computed after the buttons it holds, so it reads their current
			// visibility and hides itself when none of them show.
			lladdsecotodascorridas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.Operacao == TabelaZoo.ENOperacao.Padrao && (btaddsecotodascorridas.Visibility == ViewStates.Visible || btaddseco2todascorridas.Visibility == ViewStates.Visible));
			btaddgrupo.Visibility = Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.Operacao == TabelaZoo.ENOperacao.Padrao && detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.DZ);
			CorBotao(btaddgrupo,detalhe.AddGrupo);
			btaddpasse.Visibility = Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.Operacao == TabelaZoo.ENOperacao.Padrao && detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.DG);
			CorBotao(btaddpasse,detalhe.AddPasse);
			btaddpassevv.Visibility = Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.Operacao == TabelaZoo.ENOperacao.Padrao && detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.DG);
			CorBotao(btaddpassevv,detalhe.AddPasseVV);
			// The extras row is visible when at least one of grupo, passe, passevv or invertido is
			// visible.
			lladdetc1.Visibility = Utils.ViewStateTrueVisibleFalseGone(btaddgrupo.Visibility == ViewStates.Visible || btaddpasse.Visibility == ViewStates.Visible || btaddpassevv.Visibility == ViewStates.Visible || btaddinvertido.Visibility == ViewStates.Visible);
			// In DG/TG, selecting the full range as individual corridas becomes the "aoC" code.
			// PerformClick runs the handler, which sets the code and calls this method again.
			// Corridas then no longer equals the range, so the recursion stops after one step.
			if (detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.DG) {
				if (detalhe.Corridas == detalhe.FaixaZoo.Corridas)
					bttodascompletas.PerformClick ();
			} else if (detalhe.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.TG) {
				if (detalhe.Corridas == detalhe.FaixaZoo.Corridas)
					bttodascompletas.PerformClick ();
			}
		}
		/// <summary>
		/// Shared highlight for buttons, using the same drawables and text colours as the selected
		/// and unselected grid cells.
		/// </summary>
		public static void CorBotao(Button b, Boolean selecionado){
			if (selecionado) {
				b.SetBackgroundResource (Resource.Drawable.redbutton_cell);
				b.SetTextColor (EmitirZooAct.CorForeSelecionado);
			} else {
				b.SetBackgroundResource (Resource.Drawable.clearbutton_cell);
				b.SetTextColor (EmitirZooAct.CorForeNaoSelecionado);
			}
		}
	}
}
