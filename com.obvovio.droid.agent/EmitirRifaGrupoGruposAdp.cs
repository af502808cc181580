/*
 * Lists the group numbers from 1 to 25 that can still be chosen for a group raffle bet and shows
 * how many times the current bet holds each one. RefreshNumeros fills Itens and must run before
 * anything appears, because the constructor leaves Itens empty. GetView draws each number through
 * a ViewHolder kept in the view's Tag. A tap on a row calls SelecionarGrupo and a long press calls
 * SelecionarGrupoDouble.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Android.Content;
using Android.Graphics;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using Android.Content.Res;

namespace com.obvovio.droid.agent
{
    public class EmitirRifaGrupoGruposAdp : BaseAdapter<int>
	{
		public List<int> Itens = new List<int>();

		public EmitirRifaGrupoGruposAdp ()
		{
		}

        /// <summary>
        /// Rebuilds Itens from 1 through 25, leaving out each number in the list returned by
        /// GetRifaJBNumerosIndisponiveis. With no bet, or no extractions chosen, that list stays
        /// empty and all 25 numbers appear. Pass notify false to fill the list without redrawing.
        /// </summary>
        public void RefreshNumeros(bool notify = true)
        {
			List<int> disponiveis = new List<int>();
            if (EmitirRifaGrupoAct.Currentx.Aposta != null && EmitirRifaGrupoAct.Currentx.Aposta.Extracoes.Count > 0)
			{
				// Only the earliest chosen extraction, ordered by D, is consulted, through its EI.
				// For example, if the call returns 3 and 7, Itens becomes the other 23 numbers: 1,
				// 2, 4, 5, 6, and 8 through 25.
				disponiveis = Contexto.Ctx.GetRifaJBNumerosIndisponiveis(TipoAposta.ENTipo.RG, EmitirRifaGrupoAct.Currentx.Aposta.Extracoes.OrderBy(e => e.D).First().EI);
            }

            this.Itens.Clear();
            for (int i = 1; i < 26; i++)
            {
                if (!disponiveis.Contains(i))
                {
                    Itens.Add(i);
                }
            }
            if (notify)
            {
                this.NotifyDataSetChanged();
            }
        }


		public override long GetItemId(int position)
		{
			return position;
		}

		public override int this[int position]
		{
			get
			{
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

		private ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            int disp = this[position];

            bool newView;

            ViewHolder h;

			if ((object)cview == null) {
                newView = true;
				h = new ViewHolder();
			} else {
                newView = false;
				h = GetViewHolder (cview);
			}

            // Kept on the holder because the tap and long-press handlers, attached once at
            // inflation, read the number from it.
            h.disp = disp;

            if (newView)
			{
				cview = EmitirRifaGrupoAct.Currentx.LayoutInflater.Inflate (Resource.Layout.catRifaGrupoNumero, null);
                h.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
				h.llroot.Click += delegate {
					EmitirRifaGrupoAct.Currentx.Aposta.SelecionarGrupo(GetViewHolder(cview).disp);
				};
                h.vborder = cview.FindViewById<View>(Resource.Id.vborder);
                h.tvfator = cview.FindViewById<GTextView>(Resource.Id.tvfator);
                h.tvdezena = cview.FindViewById<GTextView>(Resource.Id.tvdezena);

					h.llroot.LongClick += delegate {
						EmitirRifaGrupoAct.Currentx.Aposta.SelecionarGrupoDouble(GetViewHolder(cview).disp);
					};
            }
            // Numbers below ten get a leading zero, so 5 shows as 05.
            h.tvdezena.Text = disp.ToString("00");

            // The multiplier label shows only when the bet holds the number more than once; a
            // count of 3 shows 3x. A count of 1 still highlights the row but keeps the label gone.
            int count = EmitirRifaGrupoAct.Currentx.Aposta.QuantidadeGrupo(disp);
            h.tvfator.Visibility = Utils.ViewStateTrueVisibleFalseGone(count > 1);
            if (EmitirRifaGrupoAct.Currentx.Aposta != null && count > 0)
            {
                h.vborder.SetBackgroundResource(Resource.Drawable.border_oval_red);
                h.tvdezena.SetTextColor(EmitirRifaGrupoAct.CorForeSelecionada);
                h.tvfator.Text = count.ToString() + "x";
            }
            else
            {
                h.vborder.SetBackgroundResource(Resource.Drawable.border_oval_gray);
                h.tvdezena.SetTextColor(EmitirRifaGrupoAct.CorForeNaoSelecionada);
            }

            cview.Tag = h;

			return cview;
        }

        class ViewHolder : Java.Lang.Object
        {
			public LinearLayout llroot;
			public View vborder;
            public int disp;
            public GTextView tvdezena;
            public GTextView tvfator;
        }

	}
}
