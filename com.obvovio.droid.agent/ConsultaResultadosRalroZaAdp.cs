/*
 * Supplies the rows of the results list. The first line shows the date, the first participant and
 * the result, and the second shows the time and the second participant. Views handed back by the
 * list are reused through a holder kept in their Tag. A tournament line appears only on the first
 * row of each run of equal TorneioId.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Android.App;
using Android.Content;
using Android.Database;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    public class ConsultaResultadosRalroZaAdp : BaseAdapter<EventoResultadoInfo>
    {
        ConsultaResultadosRalroZaAct Act;
        List<EventoResultadoInfo> itens;
        /// <summary>
        /// Modalities used to turn a TorneioId into a tournament name.
        /// </summary>
        List<ModalidadeEvento> mm;

        public ConsultaResultadosRalroZaAdp(ConsultaResultadosRalroZaAct act, List<ModalidadeEvento> mmd, List<EventoResultadoInfo> itens)
        {
            this.Act = act;
            this.mm = mmd;
            this.itens = itens;
        }

        public override int Count
        {
            get { return itens.Count(); }
        }

        public override EventoResultadoInfo this[int position]
        {
            get { return itens[position]; }
        }

        public override long GetItemId(int position)
        {
            return position;
        }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            try
            {
                bool novo = cview ==null;
                EventoResultadoInfo e = this[position];
                GViewHolder holder;
                // A new view has its three text views looked up once and kept in the holder.
                if (novo)
                {
                    holder = new GViewHolder();
                    cview = Act.LayoutInflater.Inflate(Resource.Layout.ConsultaResultadosRalroZaItem, null);
                    holder.tvtorneio = cview.FindViewById<TextView>(Resource.Id.tvitemtorneio);
                    holder.tvevento = cview.FindViewById<TextView>(Resource.Id.tvevento);
                    holder.tvevento2 = cview.FindViewById<TextView>(Resource.Id.tvevento2);
                }
                else
                {
                    // A reused view carries the holder stored at the next step on its earlier
                    // pass, so the lookups are not repeated.
                    holder = (GViewHolder)cview.Tag;
                }
                holder.item = e;
                cview.Tag = holder;

                // At position 0 the first test short-circuits, so this[-1] is never read. With
                // tournament ids 3, 3, 8, rows 0 and 2 show the line and row 1 hides it.
                holder.tvtorneio.Visibility = Utils.ViewStateTrueVisibleFalseGone(position==0 || e.TorneioId!= this[position-1].TorneioId);

                if (holder.tvtorneio.Visibility == ViewStates.Visible){
                    string mt = "** DIVERSOS";
                    // Tournament names are looked up only under the modality with MI 1. If none
                    // exists, no tournament is found. An unknown tournament shows
                    // "** DIVERSOS".
                    ModalidadeEvento m = mm.FirstOrDefault(x => x.MI == 1);
                    TorneioEvento t = m == null ? null : m.CobPM.Torns.FirstOrDefault(x => x.TI == e.TorneioId);
                    if(t != null)
                    {
                        mt = "Torneio " + t.No + " - "+t.CNo;
                    }
                    holder.tvtorneio.Text  ="*** " + mt;
                }

                try
                {
                    
                    // Two participants are needed. On failure the first line shows the event id
                    // and the error message, and the second line keeps its earlier text, which on
                    // a reused view belongs to another event.
                    holder.tvevento.Text = e.InicioEvento.ToString("dd/MM") + " " + e.Participantes[0].Nome.Right(15, " ") + " " + e.Resultado.Center(11);
                    holder.tvevento2.Text = e.InicioEvento.ToString("HH:mm") + " " + e.Participantes[1].Nome.Right(15, " ");


                }
                catch(Exception ee)
                {
                    holder.tvevento.Text = e.EventoId.ToString()+" "+ee.Message;
                }

            }
            catch (Exception ee)
            {
                // Any other failure is shown as a toast, and the view is returned as far as it was
                // filled.
                GToast.Show("Erro Load " + ee.Message, true, ToastLength.Short);
            }
            return cview;
        }


        private GViewHolder GetViewHolder(View v)
        {
            return v.Tag as GViewHolder;
        }

        class GViewHolder : Java.Lang.Object
        {
            public EventoResultadoInfo item;
            public TextView tvtorneio;
            public TextView tvevento;
            public TextView tvevento2;
        }
    }
}
