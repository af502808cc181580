/*
 * Binds a button to a dialog for picking TipoAposta.ENTipo values, in single or multiple mode,
 * with minimum and maximum count limits. A factory sets the limits and default selection, labels
 * the button and wires its click to Show. Show lets the adapter hold the in-dialog selection and
 * copies it into Selecionados only when ValidarLista passes. GetIn turns the committed selection
 * into an In clause.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    public class TipoApostaPicker
    {
        private GActivity act;
        private Button b;

        /// <summary>
        /// A qtmax of -1 means no upper limit. A qtmin of -1 likewise disables the lower check.
        /// </summary>
        private bool multip = false;
        private int qtmin = 0;
        private int qtmax = -1;

        private TipoApostaAdp teadp;

        public List<TipoAposta.ENTipo> Itens = new List<TipoAposta.ENTipo>();
        public List<TipoAposta.ENTipo> Selecionados = new List<TipoAposta.ENTipo>();

        public TipoApostaPicker() 
        {
        }

        public static TipoApostaPicker CreateTipoApostaPickerMultiple(GActivity act, Button b, bool todosdef, int qtmin = 0, int qtmax = -1)
        {
            TipoApostaPicker r = new TipoApostaPicker();
            r.act = act;
            r.b = b;
            r.multip = true;
            r.qtmin = qtmin;
            r.qtmax = qtmax;
            r.Itens = Contexto.Ctx.GetTiposAposta();
            if(todosdef)
                r.Selecionados.AddRange(r.Itens);

            r.SetLabel();

            b.Click += (s,e) => 
            {    
                    r.Show();
            };

            return r;
        }

         /// <summary>
         /// Single mode, with a maximum of 1 and a minimum of 1 when mandatorio is true. defd is
         /// always added, so even an optional picker starts with one item.
         /// </summary>
         public static TipoApostaPicker CreateTipoApostaPickerSingle(GActivity act, Button b, bool mandatorio, TipoAposta.ENTipo defd)
         {
            TipoApostaPicker r = new TipoApostaPicker();
            r.act = act;
            r.b = b;
            r.multip = false;
            r.qtmin = (mandatorio ? 1 : 0);
            r.qtmax = 1;
            r.Itens = Contexto.Ctx.GetTiposAposta();
            r.Selecionados.Add(defd);

            r.SetLabel();

            b.Click += (s,e) => 
            {    
                r.Show();
            };

            return r;
         }

         /// <summary>
         /// Checks the committed selection, whether or not the dialog was ever opened.
         /// </summary>
         public void ValidarSelecao()
         {
            ValidarLista(this.Selecionados);
         }

         private void ValidarLista(List<TipoAposta.ENTipo> sel)
         {
            // For example, with qtmin 2 and one item selected, this throws "Selecione ao menos 2
            // tipos".
            if(qtmin != -1 && sel.Count < qtmin)
                throw new Exception("Selecione ao menos " + qtmin.ToString() + (qtmin == 1 ? " tipo." : " tipos"));
            
            if(qtmax != -1 && sel.Count > qtmax)
                throw new Exception("Selecione no máximo " + qtmax.ToString() + (qtmax == 1 ? " tipo." : " tipos"));
         }

         private void Show()
         {
                GDialog gd = new GDialog(this.act);
              
                View gview = act.LayoutInflater.Inflate(Resource.Layout.SelTipoApostaGrid, null);
                ListView gridview = gview.FindViewById<ListView>(Resource.Id.grd);
                Button btbusca = gview.FindViewById<Button>(Resource.Id.bt1);
                Button btvoltar = gview.FindViewById<Button>(Resource.Id.bt2);

                this.teadp = new TipoApostaAdp(this.act, this.Itens, multip, this.Selecionados, gview.FindViewById<LinearLayout>(Resource.Id.ll1),
                                               gview.FindViewById<ImageView>(Resource.Id.im2),
                                               gview.FindViewById<ImageView>(Resource.Id.im3), btbusca);
                gridview.Adapter = teadp;

                gview.FindViewById<Button>(Resource.Id.bt1).Click += (s,e) => 
                {

                   try
                   {
                        // An invalid choice shows a toast and leaves the dialog open, with the
                        // committed Selecionados unchanged.
                        ValidarLista(teadp.Selecionados);
                   }
                   catch(Exception ex)
                   {
                       GToast.Show(ex.Message, true);
                       return;
                   }

                   Selecionados.Clear();
                   Selecionados.AddRange(teadp.Selecionados);
                   SetLabel();
                   gd.Dismiss();
                 };
                gview.FindViewById<Button>(Resource.Id.bt2).Click += (s,e) => {

                    gd.Dismiss();

                 };
                
                gd.SetContentView(gview);
                gd.Show(GravityFlags.Top | GravityFlags.CenterHorizontal, -1, -1, Utils.PxWidthTelax(90), Utils.PxHeightTela(90));
                // PickerClosed fires on every dismissal, whether confirmed or cancelled, so
                // listeners must read Selecionados to learn whether anything changed.
                gd.DismissEvent += (s,e) => {

                     if(this.PickerClosed != null)
                         this.PickerClosed(this,  new EventArgs());

                 };
         }

        public delegate void PickerClosedEventHandler(object sender, EventArgs v);
        public event PickerClosedEventHandler PickerClosed;

        private void SetLabel()
        {
            if(Selecionados.Count == 0)
            {
                this.b.Text = "Nenhum";
                return;
            }

            if(this.TodosSelecionados())
            {
                this.b.Text = "Todos";
                return;
            }

            string s = "";
            foreach(TipoAposta.ENTipo t in Selecionados)
            {
                s += (s == "" ? "" : ",") + t.ToString().Capitalize();
            }

            this.b.Text = s;
        }

        /// <summary>
        /// Compares counts only, and an empty Itens never counts as all selected.
        /// </summary>
        public bool TodosSelecionados()
        {
            return (this.Selecionados.Count == this.Itens.Count && this.Itens.Count > 0);
        }

        public string GetIn(bool todosvazio, string campo, bool and = true)
        {
            if (todosvazio && TodosSelecionados())
                return "";

            string s = "";
            foreach (TipoAposta.ENTipo v in this.Selecionados)
            {
               s += (s == "" ? "" : ",") + System.Convert.ToInt16(v).ToString();
            }

            if (s == "")
                s += "-1";

            return (and == true ? " And " : "" ) + campo + " In ( " + s + " ) ";
        }
    }
}
