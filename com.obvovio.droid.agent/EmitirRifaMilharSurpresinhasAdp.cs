/*
 * Feeds a fixed row of quantities 1 to 10 for the bet in EmitirRifaMilharAct.Currentx.Aposta.
 * Tapping a cell calls SetSurpresinhas with its quantity. A cell is highlighted when the bet's
 * Milhares count equals its quantity, so at most one cell is highlighted at a time.
 */
using Android.Views;
using Android.Widget;
using System.Collections.Generic;

namespace com.obvovio.droid.agent {

    public class EmitirRifaMilharSurpresinhasAdp : BaseAdapter<int> {
        public List<int> Itens = new List<int>();
        public EmitirRifaMilharSurpresinhasAdp() : base() {
            // Items are fixed at construction as 1 through 10, so position p holds p + 1.
            Itens.Clear();
            for (int i = 1; i < 11; i++) {
                Itens.Add(i);
            }
        }
        public override long GetItemId(int position) {
            return position;
        }

        public override int this[int position] {
            get {
                return Itens[position];
            }
        }
        public override int Count {
            get {
                return Itens.Count;
            }
        }
        private ViewHolder GetViewHolder(View v) {
            return v.Tag as ViewHolder;
        }

        private class ViewHolder : Java.Lang.Object {
            public LinearLayout llroot;
            public View vborder;

            /// <summary>
            /// Quantity bound to this recycled view. The click handler reads it at tap time, so a
            /// recycled view passes the quantity it now shows.
            /// </summary>
            public int disp;

            public TextView tvquantidade;
            public TextView tvlabel;

        }

        public override View GetView(int position, View cview, ViewGroup parent) {
            var item = this[position];
            var isNew = cview == null;
            var holder = isNew ? new ViewHolder() : GetViewHolder(cview);
            holder.disp = item;
            if (isNew) {
                cview = EmitirRifaMilharAct.Currentx.LayoutInflater.Inflate(Resource.Layout.itemRifaMilharSurpresinha, null, false);

                holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                holder.llroot.Click += (s, e) => {
                    // Calls SetSurpresinhas with the tapped cell's quantity.
                    EmitirRifaMilharAct.Currentx.Aposta.SetSurpresinhas(GetViewHolder(cview).disp);
                };
                holder.vborder = cview.FindViewById<View>(Resource.Id.vborder);
                holder.tvquantidade = cview.FindViewById<TextView>(Resource.Id.tvquantidade);
                holder.tvlabel = cview.FindViewById<TextView>(Resource.Id.tvlabel);
            }
            // The quantity is padded to two digits ("01" to "10"), and only 1 gets the singular
            // label.
            holder.tvquantidade.Text = item.ToString("00");
            holder.tvlabel.Text = item == 1 ? "Aposta" : "Apostas";
            // The highlight follows Milhares.Count: a bet with 3 numbers highlights the "03" cell,
            // and a count of 0 or above 10 highlights none.
            if (EmitirRifaMilharAct.Currentx.Aposta != null && EmitirRifaMilharAct.Currentx.Aposta.Milhares.Count == item){
                holder.vborder.SetBackgroundResource(Resource.Drawable.botaoEmitirApostaNumeroBorderSelected);
                holder.tvquantidade.SetTextColor(EmitirRifaMilharAct.CorForeSelecionada);
                holder.tvlabel.SetTextColor(EmitirRifaMilharAct.CorForeSelecionada);
            } else {
                holder.vborder.SetBackgroundResource(Resource.Drawable.botaoEmitirApostaNumeroBorderNormal);
                holder.tvquantidade.SetTextColor(EmitirRifaMilharAct.CorForeNaoSelecionada);
                holder.tvlabel.SetTextColor(EmitirRifaMilharAct.CorForeNaoSelecionada);
            }

            cview.Tag = holder;
            return cview;
        }

    }
}
