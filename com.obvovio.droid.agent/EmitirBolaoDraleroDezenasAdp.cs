/*
 * Renders the 100 pickable numbers, 00 to 99, as a grid whose cells reflect the state of Aposta on
 * Currentx. A tap or long tap passes the cell's number to the bet's selection methods. Each redraw
 * shows brackets on preferred numbers, a green border on chosen numbers and a multiplier badge for
 * numbers used more than once. Cells are recycled through a ViewHolder kept in the view's Tag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Views;
using Android.Widget;

namespace com.obvovio.droid.agent
{
	public class EmitirBolaoDraleroDezenasAdp : BaseAdapter<int>
	{
		public List<int> Itens = new List<int>();


		public EmitirBolaoDraleroDezenasAdp()
		{
			Itens.Clear();
			// The position equals the number, so item 37 is at position 37.
			for(int i = 0 ; i<100 ; i++){
				Itens.Add(i);
			}
		}

		public override long GetItemId(int position) { return position; }

		public override int this[int position]{
			get{
				return Itens[position];
			}
		}

		public override int Count
		{
			get
			{
				return Itens.Count;
			}
		}


		class ViewHolder : Java.Lang.Object
		{
			public LinearLayout llroot;
			public View vborder;
			public int disp;
			public GTextView tvdezena;
			public GTextView tvfator;
		}



		ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}

		public override View GetView(int position, View cview, ViewGroup parent)
		{
			var disp = this[position];
			bool baux = cview == null;
			var vh = baux ? new ViewHolder() : GetViewHolder(cview);
			vh.disp = disp;
			if (baux)
			{
				cview = EmitirBolaoDraleroAct.Currentx.LayoutInflater.Inflate(Resource.Layout.bn_item_dezena, null);

				vh.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);

				// The handlers are attached once when the cell is inflated. They read the number
				// from the Tag at click time, so a recycled cell acts on the number it currently
				// shows. The preferred-number call comes before the number call.
				vh.llroot.Click += (s, e) =>
				{
					EmitirBolaoDraleroAct.Currentx.Aposta.SelecionarPreferida(GetViewHolder(cview).disp);
					EmitirBolaoDraleroAct.Currentx.Aposta.SelecionarDezena(GetViewHolder(cview).disp);
				};

				vh.vborder = cview.FindViewById<View>(Resource.Id.vborder);
				vh.tvfator = cview.FindViewById<GTextView>(Resource.Id.tvfator);
				vh.tvdezena = cview.FindViewById<GTextView>(Resource.Id.tvdezena);

				vh.llroot.LongClick += (s, e) =>
				{
					EmitirBolaoDraleroAct.Currentx.Aposta.SelecionarPreferidaDouble(GetViewHolder(cview).disp);
					EmitirBolaoDraleroAct.Currentx.Aposta.SelecionarDezenaDouble(GetViewHolder(cview).disp);
				};

			}

			var selecionada = EmitirBolaoDraleroAct.Currentx.Aposta != null && EmitirBolaoDraleroAct.Currentx.Aposta.Preferidas.Contains(disp);
			vh.tvdezena.Text = (selecionada ? "[": "") + disp.ToString("00") + (selecionada ? "]" : "");

			var qtd = EmitirBolaoDraleroAct.Currentx.Aposta != null ? EmitirBolaoDraleroAct.Currentx.Aposta.QuantidadeDezena(disp) : 0;
			// The badge appears only when a number is used at least twice. At a count of 1 its
			// text is set to "1x" but stays hidden.
			vh.tvfator.Visibility = Utils.ViewStateTrueVisibleFalseGone(qtd>1);

			if(EmitirBolaoDraleroAct.Currentx.Aposta != null && qtd > 0)
			{
				// When UltimaDezena is true for a chosen number it gets the bottom-border style;
				// other chosen numbers get the full green rectangle.
				vh.vborder.SetBackgroundResource(EmitirBolaoDraleroAct.Currentx.Aposta.UltimaDezena(disp) ? Resource.Drawable.bn_bottom_border_green : Resource.Drawable.bn_retangulo_com_borda_ativa_green);
				vh.tvdezena.SetTextColor(EmitirBolaoDraleroAct.CorForeSelecionada);
				vh.tvfator.Text = qtd.ToString() + "x";
			}
			else
			{
				vh.vborder.SetBackgroundResource(Resource.Drawable.bn_retangulo_com_borda_ativa);
				vh.tvdezena.SetTextColor(EmitirBolaoDraleroAct.CorForeNaoSelecionada);
			}

			cview.Tag = vh;
			return cview;
		}

	}
}
