/*
 * Binds a button to a dialog for choosing sales routes from a given list, and keeps the last
 * confirmed choice in Selecionados. A factory method stores the settings, seeds the selection,
 * writes the button label and hooks the button's click to Show. Show builds a new adapter around
 * the confirmed selection. On OK, the adapter's selection is checked against qtmin and qtmax, and
 * only a passing selection replaces Selecionados, refreshes the label and closes the dialog. GetIn
 * then turns the confirmed selection into an In clause for a given field.
 */
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using System;
using System.Collections.Generic;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Picker for sales routes bound to a button. It works like the event-type picker: the dialog
    /// edits the adapter's copy, and only a valid OK stores it.
    /// </summary>
    public class RoteiroPicker
    {
        GActivity act;
        Button b;
        public List<RoteiroWorkForce> Itens = new List<RoteiroWorkForce>();
        public List<RoteiroWorkForce> Selecionados = new List<RoteiroWorkForce>();
        bool multip;
        /// <summary>
        /// A value of -1 in qtmin or qtmax switches that bound off in ValidarLista. The multiple
        /// factory defaults qtmax to -1, so it has no upper limit.
        /// </summary>
        int qtmin;
        int qtmax;
        string lab;

        RoteiroPickerAdp teadp;

        public RoteiroPicker()
        {
           
        }


        public static RoteiroPicker CreateRoteiroPickerMultiple(GActivity act, Button b, bool todosdef, List<RoteiroWorkForce> itst, int qtmin = 0, int qtmax = -1, string labx = "Selecionar Roteiros")
        {
            RoteiroPicker r = new RoteiroPicker();
            r.act = act;
            r.b = b;
            r.multip = true;
            r.qtmin = qtmin;
            r.qtmax = qtmax;
            r.lab = labx;
            r.Itens = itst;
            if (todosdef)
            {
                r.Selecionados.AddRange(r.Itens);
            }
            r.SetLabel();
            r.b.Click += (s, e) =>
            {
                r.Show();
            };
            return r;
        }

        public static RoteiroPicker CreateRoteiroPickerSingle(GActivity act, Button b, bool mandatorio, List<RoteiroWorkForce> its, RoteiroWorkForce defr = null, string labx = "Selecionar Roteiro")
        {
            RoteiroPicker r = new RoteiroPicker();
            r.act = act;
            r.b = b;
            r.multip = false;
            // Single choice allows at most one route. mandatorio makes one route required.
            r.qtmin = (mandatorio ? 1 : 0);
            r.qtmax = 1;
            r.lab = labx;
            r.Itens = its;
            if (defr != null)
            {
                r.Selecionados.Add(defr);
            }
            r.SetLabel();
            r.b.Click += (s, e) =>
            {
                r.Show();
            };
            return r;
        }

        /// <summary>
        /// Reads the confirmed selection. The exceptions carry messages for the user, which Show
        /// displays as toasts.
        /// </summary>
        public void ValidarSelecao()
        {
            ValidarLista(Selecionados);
        }

        private void ValidarLista(List<RoteiroWorkForce> sel)
        {
            // Example: qtmin 2 with one route chosen throws "Selecione ao menos 2 roteiros". A
            // qtmin of 0 or -1 never throws here.
            if (qtmin != -1 && sel.Count < qtmin)
            {
                throw new Exception("Selecione ao menos " + qtmin + (qtmin == 1 ? " roteiro." : " roteiros"));
            }

            if (qtmax != -1 && sel.Count > qtmax)
            {
                throw new Exception("Selecione no máximo " + qtmax + (qtmax == 1 ? " roteiro." : " roteiros"));
            }
        }

        void Show()
        {
            GDialog gd = new GDialog(act);
            View v = act.LayoutInflater.Inflate(Resource.Layout.roteiropicker, null);
            ListView lv = v.FindViewById<ListView>(Resource.Id.roteiropicker_lv);
            Button btok = v.FindViewById<Button>(Resource.Id.roteiropicker_btok);
            Button btcancel = v.FindViewById<Button>(Resource.Id.roteiropicker_btcancel);
            // Created fresh on each open from the confirmed selection, so cancelling leaves
            // Selecionados as it was.
            teadp = new RoteiroPickerAdp(act, Itens, multip, Selecionados, v.FindViewById<LinearLayout>(Resource.Id.roteiropicker_llaux), v.FindViewById<ImageView>(Resource.Id.roteiropicker_ivtodos), v.FindViewById<ImageView>(Resource.Id.roteiropicker_ivnenhum), btok);
            lv.Adapter = teadp;
            v.FindViewById<Button>(Resource.Id.roteiropicker_btok).Click += (s, e) =>
            {

                // A failed check returns before anything is copied, so the dialog stays open with
                // the unconfirmed taps still on screen.
                try
                {
                    ValidarLista(teadp.Selecionados);
                }
                catch (Exception ex)
                {
                    GToast.Show(ex.Message);
                    return;
                }
                // Clear then AddRange refills the same list object rather than replacing it, so
                // code holding a reference to Selecionados sees the confirmed choice.
                Selecionados.Clear();
                Selecionados.AddRange(teadp.Selecionados);
                SetLabel();
                gd.Dismiss();

            };
            v.FindViewById<Button>(Resource.Id.roteiropicker_btcancel).Click += (s, e) =>
            {
                gd.Dismiss();
            };
            gd.SetContentView(v);
            gd.Show(GravityFlags.Center, -1, 20, -1, -1);
            // Attached after Show. PickerClosed fires whether the dialog was confirmed or
            // cancelled.
            gd.DismissEvent += (s, e) =>
            {
                if (PickerClosed != null)
                {
                    PickerClosed(this, new EventArgs());
                }
            };
        }

        void SetLabel()
        {
            if (Selecionados.Count == 0)
            {
                b.Text = lab;
            }
            else if (Selecionados.Count == 1)
            {
                b.Text = Selecionados[0].Nome;
            }
            else if (TodosSelecionados())
            {
                b.Text = "Todos";
            }
            else
            {
                b.Text = Selecionados.Count + " Roteiros";
            }
        }

        public bool TodosSelecionados()
        {
            // An empty route list is never treated as all selected.
            return Selecionados.Count == Itens.Count && Itens.Count > 0;
        }

        public string GetIn(bool todosvazio, string campo, bool and = true)
        {
            if (todosvazio && TodosSelecionados())
            {
                return "";
            }

            string r = "";
            foreach (var x in Selecionados)
            {
                r += (r == "" ? "" : ",") + x.RoteiroId;
            }
            // An empty selection becomes "-1", so the In list always has at least one value.
            if (r == "")
            {
                r = "-1";
            }

            return (and ? " And " : "") + campo + " In ( " + r + " ) ";
        }

        public delegate void PickerClosedEventHandler(object sender, EventArgs v);
        public event PickerClosedEventHandler PickerClosed;
    }
}
