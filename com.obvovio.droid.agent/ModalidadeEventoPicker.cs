/*
 * Binds a button to a dialog for choosing one or more ModalidadeEvento items, with the button text
 * summarising the confirmed choice. A factory sets the limits, the label and any initial
 * selection, then hooks the button's click to Show. Show builds a fresh ModalidadeEventoPickerAdp
 * over Itens and Selecionados, and OK copies the adapter's selection back only after it passes the
 * count limits. GetIn turns the confirmed selection into an In filter fragment, and PickerClosed
 * is raised whenever the dialog goes away.
 */
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using System;
using System.Collections.Generic;

namespace com.obvovio.droid.agent
{
    public class ModalidadeEventoPicker
    {
        GActivity act;
        Button b;
        public List<ModalidadeEvento> Itens = new List<ModalidadeEvento>();
        public List<ModalidadeEvento> Selecionados = new List<ModalidadeEvento>();
        bool multip;
        int qtmin;
        int qtmax;
        string lab;

        ModalidadeEventoPickerAdp teadp;

        public ModalidadeEventoPicker()
        {
        }

        public static ModalidadeEventoPicker CreateModalidadeEventoPickerMultiple(GActivity act, Button b, bool todosdef, List<ModalidadeEvento> itens, int qtmin = 0, int qtmax = -1, string labx = "Selecionar Modalidades", ModalidadeEvento sel = null)
        {
            ModalidadeEventoPicker r = new ModalidadeEventoPicker();
            r.act = act;
            r.b = b;
            r.multip = true;
            r.qtmin = qtmin;
            r.qtmax = qtmax;
            r.lab = labx;
            r.Itens = itens;
            if (todosdef)
            {
                r.Selecionados.AddRange(r.Itens);
            }
            if (sel != null)
            {
                r.Selecionados.Add(sel);
            }
            r.SetLabel();
            r.b.Click += (s, e) =>
            {
                r.Show();
            };
            return r;
        }

        /// <summary>
        /// Single-select factory: mandatorio makes qtmin 1, so OK refuses an empty choice, while
        /// qtmax 1 caps the choice at one item.
        /// </summary>
        public static ModalidadeEventoPicker CreateModalidadeEventoPickerSingle(GActivity act, Button b, bool mandatorio, List<ModalidadeEvento> itens, ModalidadeEvento defd = null, string labx = "Selecionar Modalidade")
        {
            ModalidadeEventoPicker r = new ModalidadeEventoPicker();
            r.act = act;
            r.b = b;
            r.multip = false;
            r.qtmin = (mandatorio ? 1 : 0);
            r.qtmax = 1;
            r.lab = labx;
            r.Itens = itens;
            if (defd != null)
            {
                r.Selecionados.Add(defd);
            }
            r.SetLabel();
            r.b.Click += (s, e) =>
            {
                r.Show();
            };
            return r;
        }

        /// <summary>
        /// Each call inflates a new layout and a new adapter, so nothing from an earlier opening of
        /// the dialog is reused; Selecionados changes only through the OK handler.
        /// </summary>
        void Show()
        {
            GDialog gd = new GDialog(act);
            View v = act.LayoutInflater.Inflate(Resource.Layout.modalidadeeventopicker, null);
            ListView lv = v.FindViewById<ListView>(Resource.Id.modalidadeeventopicker_lv);
            ImageView ivtodas = v.FindViewById<ImageView>(Resource.Id.modalidadeeventopicker_ivtodas);
            ivtodas.Visibility = Utils.ViewStateTrueVisibleFalseGone(qtmax > 1);
            Button btok = v.FindViewById<Button>(Resource.Id.modalidadeeventopicker_btok);
            Button btcancel = v.FindViewById<Button>(Resource.Id.modalidadeeventopicker_btcancel);
            teadp = new ModalidadeEventoPickerAdp(act, Itens, multip, Selecionados, v.FindViewById<LinearLayout>(Resource.Id.modalidadeeventopicker_llaux), ivtodas, v.FindViewById<ImageView>(Resource.Id.modalidadeeventopicker_ivnenhum), btok);
            lv.Adapter = teadp;
            // A failed check keeps the dialog open and shows the exception text as a toast; on
            // success the confirmed list is rebuilt in place, so references to Selecionados held
            // elsewhere see the new items.
            v.FindViewById<Button>(Resource.Id.modalidadeeventopicker_btok).Click += (s, e) =>
            {
                try
                {
                    ValidarLista(teadp.Selecionados);
                }
                catch(Exception ex)
                {
                    GToast.Show(ex.Message);
                    return;
                }
                Selecionados.Clear();
                Selecionados.AddRange(teadp.Selecionados);
                SetLabel();
                gd.Dismiss();

            };
            v.FindViewById<Button>(Resource.Id.modalidadeeventopicker_btcancel).Click += (s, e) =>
            {
                gd.Dismiss();
            };
            gd.SetContentView(v);
            gd.Show(GravityFlags.Center, -1, 20, -1, -1);
            // Raised for OK and for Cancel alike, since both paths end in Dismiss.
            gd.DismissEvent += (s, e) =>
            {
                if(PickerClosed != null)
                {
                    PickerClosed(this, new EventArgs());
                }
            };
        }

        /// <summary>
        /// Checks the confirmed selection. Throws with a message meant for the user, which Show
        /// displays as a toast.
        /// </summary>
        public void ValidarSelecao()
        {
            ValidarLista(Selecionados);
        }

        private void ValidarLista(List<ModalidadeEvento> sel)
        {
            // A limit of -1 disables that side of the check. Example: qtmin 2 with one item gives
            // "Selecione ao menos 2 modalidades".
            if (qtmin != -1 && sel.Count < qtmin)
            {
                throw new Exception("Selecione ao menos " + qtmin + (qtmin == 1 ? " modalidade." : " modalidades"));
            }

            if (qtmax != -1 && sel.Count > qtmax)
            {
                throw new Exception("Selecione no máximo " + qtmax + (qtmax == 1 ? " modalidade." : " modalidades"));
            }
        }

        /// <summary>
        /// One selection is checked before the all-selected case, so a list whose only item is
        /// selected shows that item's name rather than "Todas".
        /// </summary>
        void SetLabel()
        {
            if (Selecionados.Count == 0)
            {
                b.Text = lab;
            }
            else if (Selecionados.Count == 1)
            {
                b.Text = Selecionados[0].No;
            }
            else if (TodosSelecionados())
            {
                b.Text = "Todas";
            }
            else
            {
                b.Text = Selecionados.Count + " Modalidades";
            }
        }

        /// <summary>
        /// Compares only the counts, and an empty Itens never counts as all selected.
        /// </summary>
        public bool TodosSelecionados()
        {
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
                r += (r == "" ? "" : ",") + x.MI;
            }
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
