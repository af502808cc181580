/*
 * Backs grids of numbers held as strings, with instances linked through NumerosAdp and
 * SelecionadosAdp, which must be set before views are bound or tapped. Tapping a number in any
 * instance toggles it in SelecionadosAdp.Itens, notifies both linked adapters and runs
 * AcaoCalculo. ItensCompleto holds the full list and Itens the window on screen. Rw, Ff and Goto
 * move that window in steps of up to 200 and recompute RwVisibility and FfVisibility.
 * RemoverNumerosGeral takes numbers out of every list, including Contexto.Ctx.RetRifaNumero.
 */
using Android.Graphics;
using Android.Views;
using Android.Widget;
using Newtonsoft.Json;
using BelroVan.Pcl.Dto;
using System;
using System.Collections.Generic;
using System.Linq;

namespace com.obvovio.droid.agent {

    public class EmitirRifaNumerosAdpOutras : BaseAdapter<string> {

        public EmitirRifaNumerosAdpOutras SelecionadosAdp;
        public EmitirRifaNumerosAdpOutras NumerosAdp;
        /// <summary>
        /// Optional callback run after selection changes. Refresh calls it without a null check, so
        /// Refresh, Clear and RemoverNumerosGeral need it set.
        /// </summary>
        public Action AcaoCalculo;
        /// <summary>
        /// Visibility values for the backward and forward paging controls, recalculated by
        /// SetFFRWVisibilkity after each window move; this class only stores them.
        /// </summary>
        public ViewStates RwVisibility;
        public ViewStates FfVisibility;



        /// <summary>
        /// Full ordered list used for paging. Rw, Ff and Goto set Itens to a window of at most 200
        /// of its entries.
        /// </summary>
        public List<string> ItensCompleto = new List<string>();
        public List<string> Itens = new List<string>();


        /// <summary>
        /// Redraws, reruns the calculation and recomputes the paging visibility, ignoring any
        /// exception.
        /// </summary>
        public void AddExternal() {
            try {
                this.NotifyDataSetChanged();
                if (AcaoCalculo != null) {
                    AcaoCalculo.Invoke();
                }
                SetFFRWVisibilkity();
            } catch {

            }
        }

        public void Rw() {
            if (ItensCompleto.Count == 0) {
                GToast.Show("Não existem números disponíveis", true);
            } else {
                int i;
                // Example: if the window starts at index 450, start is 250 and the new window
                // covers indices 250 to 449. From index 120, start clamps to 0, and an empty
                // window also restarts at 0.
                i = Itens.Count == 0 ? 0 : ItensCompleto.IndexOf(Itens.First());
                var start = i - 200;
                if (start < 0)
                    start = 0;
                // Each window is sorted after slicing, which changes its order but not its
                // membership.
                Itens = ItensCompleto.Skip(start).Take(200).OrderBy(x => x).ToList();
            }
            this.NotifyDataSetChanged();
            SetFFRWVisibilkity();
        }

        public void Ff() {
            int i;
            // The next window starts right after the last shown item, so a last item at index 199
            // gives indices 200 to 399. When the final number is already shown, Skip leaves
            // nothing and the window becomes empty.
            i = Itens.Count == 0 ? 0 : ItensCompleto.IndexOf(Itens.Last());
            if (ItensCompleto.Count == 0) {
                GToast.Show("Não existem números disponíveis", true);
            } else {
                Itens = ItensCompleto.Skip(i + 1).Take(200).ToList().OrderBy(x => x).ToList();
            }
            this.NotifyDataSetChanged();
            SetFFRWVisibilkity();
        }

        public void Goto(string num) {
            var yi = ItensCompleto.IndexOf(num);
            if (yi == -1)
                return;
            // The window starts one entry before the target, so the target appears second. For
            // index 0, Skip(-1) behaves like Skip(0), and an unknown number leaves the window
            // unchanged.
            Itens = ItensCompleto.Skip(yi - 1).Take(200).OrderBy(x => x).ToList();
            this.NotifyDataSetChanged();
            SetFFRWVisibilkity();
        }

        private void SetFFRWVisibilkity() {
            // Backward is visible when the window doesn't start at the first number, and forward
            // when the window is empty or doesn't end at the last one. Invisible keeps a hidden
            // control's space.
            RwVisibility = Utils.ViewStateTrueVisibleFalseInvisible((Itens.Count != 0 && Itens.First() != ItensCompleto.First()));
            FfVisibility = Utils.ViewStateTrueVisibleFalseInvisible((Itens.Count == 0 || Itens.Last() != ItensCompleto.Last()));
        }

        public EmitirRifaNumerosAdpOutras() : base() {

        }
        public static Android.Graphics.Color CorForeSelecionada = Android.Graphics.Color.ParseColor("#ffffff");
        public static Android.Graphics.Color CorForeNaoSelecionada = Android.Graphics.Color.ParseColor("#1f1f1f");

        public override long GetItemId(int position) {
            return position;
        }

        public override string this[int position] {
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

            public string numero;

            public TextView tvnumero;

        }

        public override View GetView(int position, View cview, ViewGroup parent) {

            var numero = Itens[position];
            var isNew = cview == null;
            var holder = isNew ? new ViewHolder() : GetViewHolder(cview);
            holder.numero = numero;
            if (isNew) {
                // Views are inflated through EmitirRifaAct.Currentx, so that activity must exist
                // when the grid is first drawn.
                cview = EmitirRifaAct.Currentx.LayoutInflater.Inflate(Resource.Layout.itemEmitirRifaNumeroOutras, null, false);

                holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                holder.llroot.Click += (s, e) => {
                    var num = GetViewHolder(cview).numero;
                    // Toggles the number: a chosen number is removed, otherwise it is added,
                    // unless 300 are already chosen, in which case a toast asks for a separate
                    // bet.
                    if (this.SelecionadosAdp.Itens.Contains(num)) {
                        this.SelecionadosAdp.Itens.Remove(this.SelecionadosAdp.Itens.FirstOrDefault(x=>x==num));
                    } else if(this.SelecionadosAdp.Itens.Count >= 300) {
                        GToast.Show("Quantidade Máxima de Números Por Aposta=300.\nConclua esta aposta e crie uma aposta adicional.", true);
                    } else {
                        // The number is added to the list returned by Utils.Clone, which is then
                        // sorted and assigned back to SelecionadosAdp.Itens.
                        var lst = Utils.Clone(this.SelecionadosAdp.Itens);
                        lst.Add(num);
                        this.SelecionadosAdp.Itens = lst.OrderBy(wx => wx).ToList();
                    }
                    this.SelecionadosAdp.NotifyDataSetChanged();
                    this.NumerosAdp.NotifyDataSetChanged();

                    if (AcaoCalculo != null) {
                        AcaoCalculo.Invoke();
                    }
                };
                holder.vborder = cview.FindViewById<View>(Resource.Id.vborder);

                holder.tvnumero = cview.FindViewById<TextView>(Resource.Id.tvnumero);
            }
            holder.tvnumero.Text = numero;
            // Chosen numbers get the disabled border and white text. Every linked adapter checks
            // the same SelecionadosAdp, so they agree on which numbers are chosen.
            if (this.SelecionadosAdp.Itens.Contains(numero)) {
                holder.vborder.SetBackgroundResource(Resource.Drawable.botaoEmitirApostaNumeroBorderDisabled);
                holder.tvnumero.SetTextColor(CorForeSelecionada);
            } else {
                holder.vborder.SetBackgroundResource(Resource.Drawable.botaoEmitirApostaNumeroBorderDefault);
                holder.tvnumero.SetTextColor(CorForeNaoSelecionada);
            }
            cview.Tag = holder;

            return cview;
        }

        public void Refresh() {
            this.SelecionadosAdp.NotifyDataSetChanged();
            this.NumerosAdp.NotifyDataSetChanged();
            AcaoCalculo();
        }

        public void Clear() {
            this.SelecionadosAdp.Itens.Clear();
            this.Refresh();
        }

        /// <summary>
        /// Removes each number from both linked adapters' full and windowed lists and from every
        /// list in Contexto.Ctx.RetRifaNumero, then refreshes. Iterating a copy of nums lets the
        /// caller pass one of those same lists.
        /// </summary>
        public void RemoverNumerosGeral(List<string> nums) {
            foreach (var n in nums.ToArray()) {
                if (NumerosAdp.ItensCompleto.Contains(n))
                    NumerosAdp.ItensCompleto.Remove(n);
                if (NumerosAdp.Itens.Contains(n))
                    NumerosAdp.Itens.Remove(n);
                if (SelecionadosAdp.ItensCompleto.Contains(n))
                    SelecionadosAdp.ItensCompleto.Remove(n);
                if (SelecionadosAdp.Itens.Contains(n))
                    SelecionadosAdp.Itens.Remove(n);
                foreach (var kv in Contexto.Ctx.RetRifaNumero) {
                    if (kv.Value.Contains(n))
                        kv.Value.Remove(n);
                }
            }
            this.Refresh();
        }

    }
}
