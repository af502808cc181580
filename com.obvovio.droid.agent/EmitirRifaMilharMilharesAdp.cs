/*
 * Feeds a grid of four-digit numbers for the bet held in EmitirRifaMilharAct.Currentx.Aposta.
 * RefreshNumeros rebuilds Itens with the bet's chosen numbers first, then every other number from
 * 0 to 9999 not reported unavailable for the bet's earliest extraction. Position 0 is an extra "+"
 * cell mapped to -1, so real items sit at Itens[position - 1]. A tap on a number calls
 * SelecionarMilhar and a long tap calls SelecionarMilharDouble. The "+" cell prompts for a number
 * validated across all extractions, and cell colours and the "Nx" badge come from
 * QuantidadeMilhar.
 */
using Android.Views;
using Android.Widget;
using System;
using System.Collections.Generic;
using System.Linq;

namespace com.obvovio.droid.agent {


    public class EmitirRifaMilharMilharesAdp : BaseAdapter<int> {



        /// <summary>
        /// Holds numbers only, filled by RefreshNumeros; the "+" cell is not stored here.
        /// </summary>
        public List<int> Itens = new List<int>();
        public EmitirRifaMilharMilharesAdp() : base() {
        }

        /// <summary>
        /// With notify false, the list is rebuilt without calling NotifyDataSetChanged.
        /// </summary>
        public void RefreshNumeros(bool notify=true) {

            List<int> disp = new List<int>();
            // Unavailable numbers are queried only when the bet has at least one extraction, and
            // only for the extraction with the smallest D.
            if(EmitirRifaMilharAct.Currentx.Aposta != null && EmitirRifaMilharAct.Currentx.Aposta.Extracoes.Count > 0) {
                disp = Contexto.Ctx.GetRifaJBNumerosIndisponiveis(BelroVan.Pcl.Dto.TipoAposta.ENTipo.RM, EmitirRifaMilharAct.Currentx.Aposta.Extracoes.OrderBy(e => e.D).First().EI);
            }
            Itens.Clear();
            
            // Example: chosen numbers 12, 12 and 500 with unavailable 3 give Itens = 12, 500, 0,
            // 1, 2, 4 … 9999, which is 9999 entries and a Count of 10000. A chosen number stays
            // listed even if it is unavailable.
            var mils = EmitirRifaMilharAct.Currentx.Aposta != null ? EmitirRifaMilharAct.Currentx.Aposta.Milhares.Distinct() : new List<int>();
            Itens.AddRange(mils);
            for (int i = 0; i < 10000; i++) {
                if (!disp.Contains(i) && !mils.Contains(i)) {
                    Itens.Add(i);
                }
            }
            if (notify) {
                NotifyDataSetChanged();
            }
        }


        public override long GetItemId(int position) {
            // Position 0, the "+" cell, gets id -1, and every other id equals its position.
            return position == 0 ? -1 : position;
        }

        public override int this[int position] {
            get {
                // Shifts by one to skip the "+" cell, so position 1 returns Itens[0].
                return position == 0 ? -1 : Itens[position-1];
            }
        }

        public override int Count {
            get {
                // Without a bet, Count is 0 and the grid is empty, including the "+" cell.
                return EmitirRifaMilharAct.Currentx.Aposta != null ? Itens.Count + 1 : 0;
            }
        }

        private ViewHolder GetViewHolder(View v) {
            return v.Tag as ViewHolder;
        }

        private class ViewHolder : Java.Lang.Object {
            public LinearLayout llroot;
            public View vborder;

            /// <summary>
            /// Number currently bound to this recycled view, or -1 for the "+" cell. The handlers
            /// read it at tap time instead of capturing a value.
            /// </summary>
            public int disp;

            public GTextView tvmilhar;
            public GTextView tvfator;

        }

        public override View GetView(int position, View cview, ViewGroup parent) {

            var disp = this[position];

            var isNew = cview == null;
            var holder = isNew ? new ViewHolder() : GetViewHolder(cview);
            // Updated on every bind, so handlers attached once to a recycled view act on the
            // number it now shows.
            holder.disp = disp;
            if (isNew) {
                // Handlers are attached only when a view is inflated, and a recycled view keeps
                // them.
                cview = EmitirRifaMilharAct.Currentx.LayoutInflater.Inflate(Resource.Layout.itemRifaMilharMilhar, null, false);

                holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                holder.llroot.Click += (s, e) => {
                    var d = GetViewHolder(cview).disp;
                    if(d == -1) {
                        // The prompt accepts 0 to 9999, starting at 0, and its validator checks
                        // the single number against all of the bet's extractions. A result of -1
                        // is ignored; otherwise SelecionarMilharDouble is called when the bet
                        // already has the number, and SelecionarMilhar when it does not.
                        Utils.InformarNumero(
                        (num) => {
                            if (num == -1) {
                                return;
                            } 
                            if (EmitirRifaMilharAct.Currentx.Aposta.ContemMilhar((int)num)) {
                                EmitirRifaMilharAct.Currentx.Aposta.SelecionarMilharDouble((int)num);
                            } else {
                                EmitirRifaMilharAct.Currentx.Aposta.SelecionarMilhar((int)num);
                            }
                        }, EmitirRifaMilharAct.Currentx, "Informe o Milhar Desejado", 0, 0, 9999,
                        (num) => { return Contexto.Ctx.ValidarNumerosDisponiveisEmTodasAsExtracoes(BelroVan.Pcl.Dto.TipoAposta.ENTipo.RM, EmitirRifaMilharAct.Currentx.Aposta.Extracoes, new List<int> { (int)num }); });
                        return;
                    } else {
                        EmitirRifaMilharAct.Currentx.Aposta.SelecionarMilhar(GetViewHolder(cview).disp);
                    }
                };
                holder.vborder = cview.FindViewById<View>(Resource.Id.vborder);
                holder.tvfator = cview.FindViewById<GTextView>(Resource.Id.tvfator);
                holder.tvmilhar = cview.FindViewById<GTextView>(Resource.Id.tvmilhar);
                holder.llroot.LongClick += (s, e) => {
                    var d = GetViewHolder(cview).disp;
                    // Long taps on the "+" cell do nothing.
                    if (d != -1) {
                        EmitirRifaMilharAct.Currentx.Aposta.SelecionarMilharDouble(d);
                    }
                };

            }
            if(disp == -1) {
                holder.tvmilhar.Text = "+";
                holder.tvmilhar.TextSize = 22;
                holder.tvfator.Visibility = ViewStates.Gone;
                holder.vborder.SetBackgroundResource(Resource.Drawable.botaoEmitirApostaNumeroBorderNormal);
                holder.tvmilhar.SetTextColor(EmitirRifaMilharAct.CorForeNaoSelecionada);
            } else {
                holder.tvmilhar.Text = disp.ToString("0000");
                // fator comes from QuantidadeMilhar. For example, 2 shows the "2x" badge with the
                // selected style, 1 shows the selected style without a badge, and 0 uses the
                // normal style.
                var fator = EmitirRifaMilharAct.Currentx.Aposta.QuantidadeMilhar(disp);
                holder.tvfator.Visibility = Utils.ViewStateTrueVisibleFalseGone(fator > 1);
                holder.tvmilhar.TextSize = 16;
                if(EmitirRifaMilharAct.Currentx.Aposta != null && fator > 0) {
                    holder.vborder.SetBackgroundResource(Resource.Drawable.botaoEmitirApostaNumeroBorderSelected);
                    holder.tvmilhar.SetTextColor(EmitirRifaMilharAct.CorForeSelecionada);
                    holder.tvfator.Text = fator.ToString()+"x";
                } else {
                    holder.vborder.SetBackgroundResource(Resource.Drawable.botaoEmitirApostaNumeroBorderNormal);
                    holder.tvmilhar.SetTextColor(EmitirRifaMilharAct.CorForeNaoSelecionada);
                }
            }

            // The tag is set after binding so GetViewHolder finds the holder when the view is
            // recycled or tapped.
            cview.Tag = holder;
            return cview;
        }

        }

    }
