/*
 * Binds a button to a dialog for choosing agents from a list. The static factory fills the picker,
 * sets the button text from the current choice and opens the dialog on each click. Show builds a
 * fresh AgentePickerAdp seeded with the confirmed Selecionados, so edits made in the dialog stay
 * in the adapter's own list until the confirm button checks them against qtmin and qtmax and
 * copies them back. Cancelling discards those edits, and each dismissal raises PickerClosed. GetIn
 * turns the confirmed choice into an In clause over AgenteId.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Content;
using Android.Widget;
using Android.Graphics;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    public class AgentePicker
    {
        private GActivity act;
        private Button b;
        private bool multip;
        /// <summary>
        /// A value of -1 turns off this bound and qtmax's in ValidarLista; the single factory
        /// always sets both bounds.
        /// </summary>
        private int qtmin;
        private int qtmax;
        private string lab;
        public List<AgenteWorkForceII> Itens = new List<AgenteWorkForceII>();
        /// <summary>
        /// The confirmed choice; it changes only through the factory's default or a confirm that
        /// passes validation.
        /// </summary>
        public List<AgenteWorkForceII> Selecionados = new List<AgenteWorkForceII>();
        private AgentePickerAdp teadp;
        public AgentePicker()
        {
        }

        public static AgentePicker CreateAgentePickerSingle(GActivity act,Button b,bool mandatorio,List<AgenteWorkForceII> itens,AgenteWorkForceII defd=null,string labx= "Selecionar Agente")
        {
            AgentePicker r = new AgentePicker();

            r.act = act;
            r.b = b;
            r.multip = false;
            // A mandatory single picker needs exactly one agent, while an optional one allows zero
            // or one.
            r.qtmin = (mandatorio ? 1 : 0);
            r.qtmax = 1;
            r.lab = labx;
            r.Itens = itens;
            if (defd != null) r.Selecionados.Add(defd);
            r.SetLabel();
            // Each click builds a new dialog and adapter, so edits left in an earlier, cancelled
            // dialog never carry over.
            r.b.Click += (s,e)=>{
                r.Show();
            };
            return r;
        }
        public void ValidarSelecao()
        {
            // Validates the confirmed choice, which exists even before the first Show.
            ValidarLista(Selecionados);
        }
        private void ValidarLista(List<AgenteWorkForceII> sel)
        {
            // For example, qtmin 1 with nothing picked throws "Selecione ao menos 1 agente."; Show
            // catches this and shows the message as a toast.
            if (qtmin != -1 && sel.Count < qtmin) throw new Exception("Selecione ao menos " + qtmin + (qtmin == 1 ? " agente." : " agentes."));
            if (qtmax != -1 && sel.Count > qtmax) throw new Exception("Selecione no máximo " + qtmax + (qtmax == 1 ? " agente." : " agentes."));
        }
        private void Show()
        {
            GDialog d = new GDialog(act);
            var v = act.LayoutInflater.Inflate(Resource.Layout.picker_agente, null);
            var gv = v.FindViewById<ListView>(Resource.Id.gv);
            var bbt = v.FindViewById<Button>(Resource.Id.bt);
            var bbtc = v.FindViewById<Button>(Resource.Id.btcancelar);
            // The adapter copies Selecionados into its own list, and receiving the confirm button
            // lets a tap in single mode confirm at once.
            teadp = new AgentePickerAdp(act, Itens, multip, Selecionados, v.FindViewById<LinearLayout>(Resource.Id.llaux), v.FindViewById<ImageView>(Resource.Id.ivtodos), v.FindViewById<ImageView>(Resource.Id.ivnenhum),bbt);
            gv.Adapter = teadp;
            v.FindViewById<Button>(Resource.Id.bt).Click+=(s,e)=>{
                try
                {
                    ValidarLista(teadp.Selecionados);
                } catch (Exception ex){
                    GToast.Show(ex.Message);return;
                }
                // Cleared and refilled instead of reassigned, so the public Selecionados keeps the
                // same list instance.
                Selecionados.Clear();
                Selecionados.AddRange(teadp.Selecionados);
                SetLabel();
                d.Dismiss();
            };
            v.FindViewById<Button>(Resource.Id.btcancelar).Click += (s, e) =>
            {
                d.Dismiss();
            };
            d.SetContentView(v);
            d.Show(Android.Views.GravityFlags.Center, -1, 20, -1, -1);
            d.DismissEvent += (s, e) =>
            {
                // Raised for confirm and for cancel alike, since both paths call Dismiss.
                PickerClosed?.Invoke(this, new EventArgs());
            };
        }
        private void SetLabel()
        {
            if (Selecionados.Count == 0)
            {
                b.Text = lab;
                return;
            }
            if (Selecionados.Count == 1)
            {
                b.Text = Selecionados[0].Nome;
                return;
            }
            if (TodosSelecionados())
            {
                b.Text = "Todos";
                return;
            }
            b.Text = Selecionados.Count.ToString() + " Agentes";
        }
        public bool TodosSelecionados()
        {
            return (Selecionados.Count == Itens.Count && Itens.Count>0);
        }
        public string GetIn(bool todosvazio, string campo, bool and = true)
        {
            if (todosvazio && TodosSelecionados()) return "";
            var ides = "";
            foreach (var x in Selecionados)
            {
                ides += (ides == "" ? "" : ",") + x.AgenteId.ToString();
            }
            if (ides == "") ides = "-1";

            return (and ? " And " : "") + campo + " In ( " + ides + " ) ";
        }
        public delegate void PickerClosedEventHandler(object sender, EventArgs v);
        public event PickerClosedEventHandler PickerClosed;
    }
}
