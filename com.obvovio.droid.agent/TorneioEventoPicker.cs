/*
 * Lets the user pick tournaments from a checklist dialog opened by a button, offering the
 * tournaments of the modalities chosen in a linked ModalidadeEventoPicker. TorneioEventoPicker
 * owns the committed selection and rebuilds its item list whenever the modality picker closes.
 * Show creates a TorneioEventoPickerAdp holding a working copy of the selection, and only OK
 * copies it back, once the count limits pass. The adapter draws rows through recycled ViewHolders,
 * toggles entries on tap, and keeps the all/none shortcuts in step through Mudou. The committed
 * selection then becomes a caption or an In clause over tournament TI values.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Views;
using Android.Graphics;
using Android.Widget;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent {
    public class TorneioEventoPicker {
        public List<TorneioEvento> Itens = new List<TorneioEvento>();
        /// <summary>
        /// The committed choice, replaced only when OK passes ValidarLista.
        /// </summary>
        public List<TorneioEvento> Selecionados = new List<TorneioEvento>();

        private GActivity act;
        private Button b;
        private int qtmin;
        private int qtmax;
        /// <summary>
        /// The caption shown while nothing is selected.
        /// </summary>
        private string lab;
        private ModalidadeEventoPicker modapk;
        private TorneioEventoPickerAdp teadp;

        public static TorneioEventoPicker CreateTorneioEventoPickerMultiple(GActivity act, Button b, ModalidadeEventoPicker modapk, int qtmin = 0, int qtmax = -1, string labx = "Selecionar Torneios") {
            TorneioEventoPicker r = new TorneioEventoPicker();
            r.act = act;
            r.b = b;
            r.modapk = modapk;
            r.qtmin = qtmin;
            r.qtmax = qtmax;
            r.lab = labx;
            r.SetLabel();
            r.b.Click += delegate {
                r.Show();
            };
            // Any close of the modality picker, confirmed or not, refreshes the tournament list.
            modapk.PickerClosed += delegate {
                r.ResolveModalidade();
            };
            // This runs once at creation so the button's enabled state matches the modality
            // picker's initial selection.
            r.ResolveModalidade();
            return r;
        }

        private void ResolveModalidade() {
            // A new list replaces the old one instead of clearing it, so an adapter built earlier
            // keeps the list it was given. Selecionados is left untouched here.
            Itens = new List<TorneioEvento>();
            if (modapk.Selecionados != null && modapk.Selecionados.Count > 0) {
                foreach (ModalidadeEvento miax in modapk.Selecionados) {
                    // The tournaments of each chosen modality are appended in order, so a
                    // tournament present in two modalities is added twice.
                    foreach (TorneioEvento tx in miax.CobPM.Torns) {
                        Itens.Add(tx);
                    }
                }
            }
            // With no modality chosen, or none holding tournaments, the button is disabled and the
            // dialog cannot be opened.
            b.Enabled = (Itens.Count > 0);
        }

        private void Show() {
            GDialog gd = new GDialog(act);
            View vwaux = act.LayoutInflater.Inflate(Resource.Layout.modaldgtorneioevento, null);
            ListView lv = vwaux.FindViewById<ListView>(Resource.Id.lvitens);
            Button btok = vwaux.FindViewById<Button>(Resource.Id.btok);
            Button btcan = vwaux.FindViewById<Button>(Resource.Id.btcan);
            ImageView ivtodos = vwaux.FindViewById<ImageView>(Resource.Id.ivopttodos);
            ivtodos.Visibility = Utils.ViewStateTrueVisibleFalseGone(qtmax > 1);
            // multiple is always true here. The adapter copies Selecionados into its own list, so
            // taps change nothing until OK.
            teadp = new TorneioEventoPickerAdp(act, Itens, true, Selecionados, vwaux.FindViewById<LinearLayout>(Resource.Id.llauxitens), ivtodos, vwaux.FindViewById<ImageView>(Resource.Id.ivoptnenhum), btok);
            lv.Adapter = teadp;
            vwaux.FindViewById<Button>(Resource.Id.btok).Click += delegate {
                try {
                    // Validation runs on the adapter's working list. A failure is shown as a toast
                    // and the dialog stays open.
                    ValidarLista(teadp.Selecionados);
                }
                catch (Exception ex) {
                    GToast.Show(ex.Message, true);
                    return;
                }
                //Apertou o OK
                Selecionados.Clear();
                // Copies the adapter's entries into the committed list, which then drives the
                // caption.
                Selecionados.AddRange(teadp.Selecionados);
                SetLabel();
                gd.Dismiss();
            };
            vwaux.FindViewById<Button>(Resource.Id.btcan).Click += delegate {
                gd.Dismiss();
            };
            gd.SetContentView(vwaux);
            gd.Show(GravityFlags.Center, -1, 20, -1, -1);
            // This fires on every dismissal, whether OK or Cancel.
            gd.DismissEvent += delegate {
                if (PickerClosed != null) {
                    PickerClosed(this, new EventArgs());
                }
            };
        }

        //Apertou o OK
        public void ValidarSelecao() {
            // Checks the committed list rather than a dialog copy, and throws the message for the
            // caller to handle.
            ValidarLista(Selecionados);
        }

        private void ValidarLista(List<TorneioEvento> sel) {
            if (qtmin != -1 && sel.Count < qtmin) {
                // Example: with qtmin 2 and one tournament chosen, this throws "Selecione ao menos
                // 2 torneios". A qtmax of -1 means no upper limit.
                throw new Exception("Selecione ao menos " + qtmin.ToString() + (qtmin == 1 ? " torneio." : " torneios"));
            }
            if (qtmax != -1 && sel.Count > qtmax) {
                throw new Exception("Selecione no máximo " + qtmax.ToString() + (qtmax == 1 ? " torneio." : " torneios"));
            }
        }

        private void SetLabel() {
            if (Selecionados.Count == 0) {
                b.Text = lab;
            }
            else if (Selecionados.Count == 1) {
                b.Text = Selecionados[0].No + " - " + Selecionados[0].CNo;
            }
            else if (TodosSelecionados()) {
                b.Text = "Todos";
            }
            else {
                b.Text = Selecionados.Count.ToString() + " Torneios";
            }
        }

        public bool TodosSelecionados() {
            // Compares counts only, not which items are chosen.
            return (Selecionados.Count == Itens.Count) && (Itens.Count > 0);
        }

        public string GetIn(bool todosvazio, string campo, bool and = true) {
            if (todosvazio && TodosSelecionados()) {
                return "";
            }
            string s = "";
            foreach (TorneioEvento te in Selecionados) {
                // Example: TI values 4 and 9 with campo "T" give " And T In ( 4,9 ) ", and an
                // empty selection gives In ( -1 ).
                s += (s == "" ? "" : ",") + te.TI.ToString();
            }
            if (s == "") {
                s = "-1";
            }
            return (and ? " And " : "") + campo + " In ( " + s + " ) ";
        }


        public delegate void PickerClosedEventHandler(object sender, EventArgs v);

        public event PickerClosedEventHandler PickerClosed;
    }

    /// <summary>
    /// Supplies the tournament dialog's rows and owns its working selection, redrawing the rows and
    /// raising SelecionadosChanged on each change.
    /// </summary>
    public class TorneioEventoPickerAdp : BaseAdapter<TorneioEvento> {
        public List<TorneioEvento> Itens = new List<TorneioEvento>();
        public List<TorneioEvento> Selecionados = new List<TorneioEvento>();

        private GActivity Act;
        bool mult;
        LinearLayout llaux;
        ImageView ivtodos;
        ImageView ivnenhum;
        Button btok;

        public TorneioEventoPickerAdp(GActivity actm, List<TorneioEvento> itens, bool multiple, List<TorneioEvento> sels = null, LinearLayout llauxx = null, 
            ImageView ivtodos = null, ImageView ivnenhum = null, Button btok = null) {
            Act = actm;
            Itens = itens;
            mult = multiple;
            llaux = llauxx;
            this.ivtodos = ivtodos;
            this.ivnenhum = ivnenhum;
            this.btok = btok;

            // The strip holding the all/none shortcuts is shown only in multiple mode.
            if (llaux != null) {
                llaux.Visibility = Utils.ViewStateTrueVisibleFalseGone(multiple);
            }

            if (this.ivtodos != null) {
                ivtodos.Click += delegate {//Apertou o todos
                    Selecionados.Clear();
                    Selecionados.AddRange(Itens);
                    Mudou();
                };
            }


            if (this.ivnenhum != null) {
                ivnenhum.Click += delegate {//Apertou o nenhum
                    Selecionados.Clear();
                    Mudou();
                };
            }

            // Copying sels keeps the caller's list apart from taps in the dialog.
            if (sels != null) {
                Selecionados.AddRange(sels);
            }

            // This runs once so the shortcut icons match the initial selection.
            Mudou();
        }

        public override long GetItemId(int position) {
            return position;
        }

        public override TorneioEvento this[int position] {
            get { return Itens[position]; }
        }

        public override int Count {
            get { return Itens.Count; }
        }

        /// <summary>
        /// Kept in the row's Tag, which requires a Java object, so a recycled row can find its
        /// holder and the item it currently shows.
        /// </summary>
        private class ViewHolder : Java.Lang.Object {
            public TorneioEvento disp;
            public LinearLayout llroot;
            public ImageView ivsel;
            public TextView tvnome;
        }

        private ViewHolder GetViewHolder(View v) {
            return v.Tag as ViewHolder;
        }

        public override View GetView(int position, View cview, ViewGroup parent) {
            TorneioEvento dtx = Itens[position];
            ViewHolder vh;
            // A recycled view arrives with its holder already set. A null one is inflated and gets
            // its click handler only once.
            bool doinflate = cview == null;
            if (doinflate) {
                vh = new ViewHolder();
            }
            else {
                vh = GetViewHolder(cview);
            }
            vh.disp = dtx;
            if (doinflate) {
                cview = Act.LayoutInflater.Inflate(Resource.Layout.modaldgtorneioeventoitem, null);
                vh.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                // The handler reads disp from the Tag at click time rather than capturing dtx, so
                // a recycled row acts on the item it now shows.
                vh.llroot.Click += delegate { //Aperceu o dispositivo.
                    TorneioEvento disp = GetViewHolder(cview).disp;
                    if (Selecionado(disp)) {
                        Selecionados.Remove(disp);
                    }
                    else {
                        // Single mode replaces the selection and then presses OK, so one tap goes
                        // straight through validation and closing.
                        if (!mult) {
                            Selecionados.Clear();
                        }
                        Selecionados.Add(disp);
                    }
                    Mudou();
                    if (!mult && btok != null) {
                        btok.PerformClick();
                    }
                };
                vh.ivsel = cview.FindViewById<ImageView>(Resource.Id.ivsel);
                vh.tvnome = cview.FindViewById<TextView>(Resource.Id.tvnome);
            }

            if (Selecionado(dtx)) {
                vh.ivsel.SetImageResource(Resource.Drawable.button_checked);
            }
            else {
                vh.ivsel.SetImageResource(Resource.Drawable.button_unchecked);
            }

            vh.tvnome.Text = dtx.No + " - " + dtx.CNo;

            // Set on every call so a freshly inflated view carries its holder for later reuse and
            // clicks.
            cview.Tag = vh;
            return cview;
        }

        private bool Selecionado(TorneioEvento s) {
            // Matches by TI rather than by reference, so an equal tournament from another list
            // counts as selected.
            return Selecionados.FirstOrDefault(x => x.TI == s.TI) != null;
        }

        public delegate void SelecionadosChangedEventHandler(object sender, EventArgs v);

        public event SelecionadosChangedEventHandler SelecionadosChanged;

        private void Mudou() {
            NotifyDataSetChanged();
            if (SelecionadosChanged != null) {
                SelecionadosChanged(this, new EventArgs());
            }
            if (ivtodos != null) {
                ivtodos.Visibility = Utils.ViewStateTrueVisibleFalseGone(Itens.Count != Selecionados.Count);
            }
            if (ivnenhum != null) {
                ivnenhum.Visibility = Utils.ViewStateTrueVisibleFalseGone(Selecionados.Count > 0);
            }
        }
    }
}
