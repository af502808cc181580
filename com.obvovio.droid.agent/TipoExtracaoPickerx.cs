/*
 * Binds a button to a modal list of extraction types and turns the confirmed choice into an SQL
 * "In" clause. A factory fills Itens from Contexto.Ctx.GetTiposExtracao, seeds Selecionados, sets
 * the button text and hooks the button's Click to Show. Show builds a TipoExtracaoAdp over Itens
 * and the current selection. On OK the adapter's selection is checked against qtmin and qtmax,
 * copied into Selecionados and relabelled. Closing the dialog by either button raises
 * PickerClosed, and GetIn later builds the filter from Selecionados.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Views;
using Android.Graphics;
using Android.Widget;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Extracao;

namespace com.obvovio.droid.agent {
    public class TipoExtracaoPickerx {
        public List<ENTipo> Itens = new List<ENTipo>();
        public List<ENTipo> Selecionados = new List<ENTipo>();

        private GActivity act;
        private Button b;
        private bool multip;
        /// <summary>
        /// A value of -1 turns that bound off in ValidarLista; the multiple factory defaults qtmax
        /// to -1, so it has no upper limit unless one is passed.
        /// </summary>
        private int qtmin;
        private int qtmax;
        /// <summary>
        /// Stays null until Show first runs, and is replaced with a new adapter each time the
        /// dialog opens.
        /// </summary>
        private TipoExtracaoAdp teadp;

        public static TipoExtracaoPickerx CreateTipoExtracaoPickerMultiple(GActivity act, Button b, 
            bool todosdef, int qtmin = 0, int qtmax = -1, 
            bool S6 = false, bool S5 = false, bool JB = false, bool KE = false, bool QS = false, bool SS = false, bool TC = false, bool BN = false, bool LT = false, bool SR = false, bool LD = false, bool BI = false, bool SM = false) {
            TipoExtracaoPickerx r = new TipoExtracaoPickerx();
            r.act = act;
            r.b = b;
            r.multip = true;
            r.qtmin = qtmin;
            r.qtmax = qtmax;
            // Each flag chooses one type group to include in Itens.
            r.Itens = Contexto.Ctx.GetTiposExtracao(S6, S5, JB, KE, QS, SS, TC, BN, LT, SR, LD, BI, SM);
            if (todosdef) {
                r.Selecionados.AddRange(r.Itens);
            }
            r.SetLabel();
            r.b.Click += delegate {
                r.Show();
            };
            return r;
        }

        public static TipoExtracaoPickerx CreateTipoExtracaoPickerSingle(GActivity act, Button b, bool mandatorio, 
            ENTipo defd,
            bool S6 = false, bool S5 = false, bool JB = false, bool KE = false, bool QS = false, bool SS = false, bool TC = false, bool BN = false, bool LT = false, bool SR = false, bool LD = false, bool BI = false, bool SM = false) {
            TipoExtracaoPickerx r = new TipoExtracaoPickerx();
            r.act = act;
            r.b = b;
            r.multip = false;
            // The single picker always caps the choice at one; mandatorio only decides whether an
            // empty choice passes.
            r.qtmin = mandatorio ? 1 : 0;
            r.qtmax = 1;
            r.Itens = Contexto.Ctx.GetTiposExtracao(S6, S5, JB, KE, QS, SS, TC, BN, LT, SR, LD, BI, SM);
            // defd is added even when it is not in Itens.
            r.Selecionados.Add(defd);
            r.SetLabel();
            r.b.Click += delegate {
                r.Show();
            };
            return r;
        }

        //Apertou o OK
        public void ValidarSelecao() {
            // Checks the confirmed selection, not the adapter's, and throws an Exception carrying
            // the message when it is out of range.
            ValidarLista(Selecionados);
        }

        private void ValidarLista(List<ENTipo> sel) {
            // For example, with qtmin 2 and one type chosen, the message reads "Selecione ao menos
            // 2 tipos".
            if (qtmin != -1 && sel.Count < qtmin) {
                throw new Exception("Selecione ao menos " + qtmin.ToString() + (qtmin == 1 ? " tipo." : " tipos"));
            }
            if (qtmax != -1 && sel.Count > qtmax) {
                throw new Exception("Selecione no máximo " + qtmax.ToString() + (qtmax == 1 ? " tipo." : " tipos"));
            }
        }

        private void Show() {
            GDialog gd = new GDialog(act);
            View vwaux = act.LayoutInflater.Inflate(Resource.Layout.modaldgtipoextracao, null);
            ListView lv = vwaux.FindViewById<ListView>(Resource.Id.lvitens);
            Button btok = vwaux.FindViewById<Button>(Resource.Id.btok);
            Button btcan = vwaux.FindViewById<Button>(Resource.Id.btcan);
            // The adapter receives the live Selecionados list, which OK later clears and refills
            // from teadp.Selecionados.
            teadp = new TipoExtracaoAdp(act, Itens, multip, Selecionados, vwaux.FindViewById<LinearLayout>(Resource.Id.llauxitens), vwaux.FindViewById<ImageView>(Resource.Id.ivopttodos), vwaux.FindViewById<ImageView>(Resource.Id.ivoptnenhum), btok);
            lv.Adapter = teadp;
            // A failed check shows the message as a toast and returns, so the dialog stays open
            // and Selecionados is not touched.
            vwaux.FindViewById<Button>(Resource.Id.btok).Click += delegate {
                try {
                    ValidarLista(teadp.Selecionados);
                }
                catch (Exception ex) {
                    GToast.Show(ex.Message, true);
                    return;
                }
                //Apertou o OK
                Selecionados.Clear();
                Selecionados.AddRange(teadp.Selecionados);
                SetLabel();
                gd.Dismiss();
            };
            vwaux.FindViewById<Button>(Resource.Id.btcan).Click += delegate {
                gd.Dismiss();
            };
            gd.SetContentView(vwaux);
            // Shown at 90% of screen width and height, anchored to the top.
            gd.Show(GravityFlags.Top | GravityFlags.CenterHorizontal, -1, -1, Utils.PxWidthTelax(90M), Utils.PxHeightTela(90M));
            // Fires for OK and cancel alike, since both handlers end in Dismiss.
            gd.DismissEvent += delegate {
                if (PickerClosed != null) {
                    PickerClosed(this, new EventArgs());
                }
            };
        }

        private void SetLabel() {
            if (Selecionados.Count == 0) {
                b.Text = "Nenhum";
            }
            else if (TodosSelecionados()) {
                b.Text = "Todos";
            }
            else {
                // Otherwise the enum names are joined with commas, with no space after each comma.
                string s = "";
                foreach (ENTipo enTipo in Selecionados) {
                    s += (s == "" ? "" : ",") + enTipo.ToString().Capitalize();
                }
                b.Text = s;
            }
        }

        public bool TodosSelecionados() {
            // A count match only; it does not check that the selected items are the ones in Itens.
            return (Selecionados.Count == Itens.Count) && (Itens.Count > 0);
        }

        public string GetIn(bool todosvazio, string campo, bool and = true) {
            if (todosvazio && TodosSelecionados()) {
                return "";
            }
            string s = "";
            foreach (ENTipo ent in Selecionados) {
                // The filter uses the Int16 value of each enum, not its name.
                s += (s == "" ? "" : ",") + Convert.ToInt16(ent).ToString();
            }
            // An empty selection becomes "-1", so the clause is still well formed.
            if (s == "") {
                s = "-1";
            }
            // For example, types with values 1 and 3, campo "tipo" and and true give " And tipo In
            // ( 1,3 ) ".
            return (and ? " And " : "") + campo + " In ( " + s + " ) ";
        }


        public delegate void PickerClosedEventHandler(object sender, EventArgs v);

        /// <summary>
        /// Raised from the dialog's DismissEvent, so listeners run after every close, not only
        /// after a confirmed change.
        /// </summary>
        public event PickerClosedEventHandler PickerClosed;
    }
}
