/*
 * Binds treasury account balance rows, one per agency, into an Android list in which agencies are
 * grouped by route. The constructor sorts a copy of the items so that rows of the same route sit
 * next to each other. GetView then uses that order to decide whether a row shows a route header, a
 * route subtotal footer or the grand total footer, by comparing the route with the neighbouring
 * rows. Three flags given at construction decide whether the linked balance row appears and
 * whether pending payment and final balance values are filled in or left blank.
 */
using Android.App;
using Android.Graphics;
using Android.Runtime;
using Android.Text;
using Android.Util;
using Android.Views;
using Android.Widget;
using Newtonsoft.Json;
using BelroVan.Pcl.Dto;
using System;
using System.Collections.Generic;
using System.Linq;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Shows the pending payment amounts only when this flag is set; the label is still printed
    /// when it is off.
    /// </summary>
    public class ConsultaContaTesourariaSaldoAgenciaAdp : BaseAdapter<ContaTesourariaSaldoAgenciaInfo>
    {
        ConsultaContaTesourariaSaldoAgenciaAct Act;
        List<ContaTesourariaSaldoAgenciaInfo> itens;
        bool exibirpgtopendente;
        /// <summary>
        /// Hides the whole linked balance line when false.
        /// </summary>
        bool exibirsldvinculado;
        /// <summary>
        /// Shows the final balance amounts only when this flag is set, as with the pending payment
        /// flag.
        /// </summary>
        bool exibirsldfinalpc;
        /// <summary>
        /// The item list must not be null, because the LINQ sort would throw on it.
        /// </summary>
        public ConsultaContaTesourariaSaldoAgenciaAdp(ConsultaContaTesourariaSaldoAgenciaAct act, List<ContaTesourariaSaldoAgenciaInfo> itens, bool exibirpgtopendente, bool exibirsldvinculado, bool exibirsldfinalpc) : base()
        {
            this.Act = act;
            // The sort puts RoteiroId after RoteiroNome, so two routes with the same name but
            // different ids still form two separate runs. The header and footer checks in GetView
            // depend on each route's rows being contiguous. ToList builds a new list, so later
            // changes to the caller's list do not reach the adapter.
            this.itens = itens.OrderBy(x => x.RoteiroNome).ThenBy(x => x.RoteiroId).ThenBy(x => x.AgenciaNome).ToList();
            this.exibirpgtopendente = exibirpgtopendente;
            this.exibirsldvinculado = exibirsldvinculado;
            this.exibirsldfinalpc = exibirsldfinalpc;
        }

        public override int Count { get { return itens.Count(); } }

        public override ContaTesourariaSaldoAgenciaInfo this[int position] { get { return itens[position]; } }

        /// <summary>
        /// The id is just the position in the sorted list, not a key from the data.
        /// </summary>
        public override long GetItemId(int position) { return position; }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            try
            {
                // Android passes a null view when there is none to recycle; only then is the
                // layout inflated and the holder filled.
                bool newview = cview == null;
                ContaTesourariaSaldoAgenciaInfo i = this[position];
                GViewHolder h;
                if (newview)
                {
                    h = new GViewHolder();
                    cview = Act.LayoutInflater.Inflate(Resource.Layout.antigos_item_expandable_list_consultacontatesourariasaldoagencia, null);
                    h.tvheaderroteiro = cview.FindViewById<TextView>(Resource.Id.tvheaderroteiro);
                    h.tvconta = cview.FindViewById<TextView>(Resource.Id.tvconta1);
                    h.tvconta2 = cview.FindViewById<TextView>(Resource.Id.tvconta2);
                    h.tvconta2b = cview.FindViewById<TextView>(Resource.Id.tvconta2b);
                    h.tvconta3 = cview.FindViewById<TextView>(Resource.Id.tvconta3);
                    h.tvconta4 = cview.FindViewById<TextView>(Resource.Id.tvconta4);
                    h.tvfooterroteiro = cview.FindViewById<TextView>(Resource.Id.tvfooterroteiro);
                    h.tvfooterroteiro2 = cview.FindViewById<TextView>(Resource.Id.tvfooterroteiro2);
                    h.tvfooterroteiro2b = cview.FindViewById<TextView>(Resource.Id.tvfooterroteiro2b);
                    h.tvfooterroteiro2c = cview.FindViewById<TextView>(Resource.Id.tvfooterroteiro2c);
                    h.tvfooterroteiro3 = cview.FindViewById<TextView>(Resource.Id.tvfooterroteiro3);
                    h.tvfooterroteiro4 = cview.FindViewById<TextView>(Resource.Id.tvfooterroteiro4);
                    h.tvfootergeral = cview.FindViewById<TextView>(Resource.Id.tvfootergeral);
                    h.tvfootergeral2 = cview.FindViewById<TextView>(Resource.Id.tvfootergeral2);
                    h.tvfootergeral2b = cview.FindViewById<TextView>(Resource.Id.tvfootergeral2b);
                    h.tvfootergeral2c = cview.FindViewById<TextView>(Resource.Id.tvfootergeral2c);
                    h.tvfootergeral3 = cview.FindViewById<TextView>(Resource.Id.tvfootergeral3);
                    h.tvfootergeral4 = cview.FindViewById<TextView>(Resource.Id.tvfootergeral4);
                }
                else
                {
                    // A recycled view already carries the holder that was stored in its Tag on an
                    // earlier call.
                    h = cview.Tag as GViewHolder;
                }
                cview.Tag = h;
                h.item = i;

                //TOTAIS NO CABEÇALHO -----------------------------------------------------------------------------------
                h.tvheaderroteiro.Visibility = (position == 0 || i.RoteiroId != this.itens[position - 1].RoteiroId) ? ViewStates.Visible : ViewStates.Gone;
                if (h.tvheaderroteiro.Visibility == ViewStates.Visible)
                {
                    h.tvheaderroteiro.Text = i.RoteiroNome;
                }
                //CORPO ------------------------------------------------------------------------------------------------
                h.tvconta.Text = "Agencia: " + i.AgenciaNome.Right(12) + " S Cta..: " + i.VlSaldo.ToString("#,##0.00").Left(13);
                // The leading blanks pad the line so that the linked balance value lines up under
                // the account balance above it.
                h.tvconta2.Text = "        " + (" ").Right(13) + " S Vinc.: " + i.VlSaldoVinculado.ToString("#,##0.00").Left(13);
                h.tvconta2.Visibility = exibirsldvinculado ? ViewStates.Visible : ViewStates.Gone;
                h.tvconta2b.Text = "Com.Pd: " + i.VlPrestacaoContasPendenteComissao.ToString("#,##0.00").Left(13) + " Out.Pd.: " + i.VlPrestacaoContasPendenteOutros.ToString("#,##0.00").Left(13);
                // When the pending payment flag is off, an empty string goes through Left, so only
                // the label shows.
                h.tvconta3.Text = "DT PC.: " + i.PrestacaoContasEmissao.ToStringV("dd/MM").Right(13) + " Pg Pend: " + ((exibirpgtopendente ? i.VlPagamentoPendente.ToString("#,##0.00") : "")).Left(13);
                h.tvconta4.Text = "Limite: " + i.VlLimite.ToString("#,##0.00").Left(13) + " Sld Fin: " + ((exibirsldfinalpc ? i.VlSaldoFinalPC.ToString("#,##0.00") : "")).Left(13);

                //TOTAIS NO RODAPÉ POR ROTEIRO --------------------------------------------------------------------------
                h.tvfooterroteiro.Visibility = (position == this.Count - 1 || i.RoteiroId != this.itens[position + 1].RoteiroId) ? ViewStates.Visible : ViewStates.Gone;
                // All subtotal lines share the first one's visibility so that the block appears or
                // hides as a unit.
                h.tvfooterroteiro2.Visibility = h.tvfooterroteiro.Visibility;
                h.tvfooterroteiro2b.Visibility = h.tvfooterroteiro.Visibility;
                h.tvfooterroteiro2c.Visibility = h.tvfooterroteiro.Visibility;
                h.tvfooterroteiro3.Visibility = h.tvfooterroteiro.Visibility;
                h.tvfooterroteiro4.Visibility = h.tvfooterroteiro.Visibility;
                if (h.tvfooterroteiro.Visibility == ViewStates.Visible)
                {
                    // The route totals are summed again over the whole list each time a footer row
                    // is bound, so their cost grows with the list size.
                    h.tvfooterroteiro.Text = "TOTAIS DO ROTEIRO".Right(21) + " S Cta..: " + this.itens.Where(x => x.RoteiroId == i.RoteiroId).Sum(x => x.VlSaldo).ToString("#,##0.00").Left(13);
                    // The agent count is the number of rows with this RoteiroId, which is the same
                    // as the number of agencies listed under the route.
                    h.tvfooterroteiro2.Text = "  Qtd.Agt: " + this.itens.Where(x => x.RoteiroId == i.RoteiroId).Count().ToString().Right(10) + " S Vinc.: " + this.itens.Where(x => x.RoteiroId == i.RoteiroId).Sum(x => x.VlSaldoVinculado).ToString("#,##0.00").Left(13);
                    h.tvfooterroteiro2b.Text = " ".Right(21) + " Com.Pd.: " + this.itens.Where(x => x.RoteiroId == i.RoteiroId).Sum(x => x.VlPrestacaoContasPendenteComissao).ToString("#,##0.00").Left(13);
                    h.tvfooterroteiro2c.Text = " ".Right(21) + " Out.Pd.: " + this.itens.Where(x => x.RoteiroId == i.RoteiroId).Sum(x => x.VlPrestacaoContasPendenteOutros).ToString("#,##0.00").Left(13);
                    h.tvfooterroteiro3.Text = " ".Right(21) + " Pg Pend: " + ((exibirpgtopendente ? this.itens.Where(x => x.RoteiroId == i.RoteiroId).Sum(x => x.VlPagamentoPendente).ToString("#,##0.00") : "")).Left(13);
                    h.tvfooterroteiro4.Text = " ".Right(21) + " Sld Fin: " + ((exibirsldfinalpc ? this.itens.Where(x => x.RoteiroId == i.RoteiroId).Sum(x => x.VlSaldoFinalPC).ToString("#,##0.00") : "")).Left(13);
                }

                //TOTAIS NO RODAPÉ GERAL --------------------------------------------------------------------------------
                h.tvfootergeral.Visibility = (position == this.Count - 1) ? ViewStates.Visible : ViewStates.Gone;
                h.tvfootergeral2.Visibility = h.tvfootergeral.Visibility;
                h.tvfootergeral2b.Visibility = h.tvfootergeral.Visibility;
                h.tvfootergeral2c.Visibility = h.tvfootergeral.Visibility;
                h.tvfootergeral3.Visibility = h.tvfootergeral.Visibility;
                h.tvfootergeral4.Visibility = h.tvfootergeral.Visibility;
                if (h.tvfootergeral.Visibility == ViewStates.Visible)
                {
                    // These sums cover every item, whatever its route.
                    h.tvfootergeral.Text = "TOTAL GERAL".Right(21) + " S Cta..: " + this.itens.Sum(x => x.VlSaldo).ToString("#,##0.00").Left(13);
                    h.tvfootergeral2.Text = "  Qtd.Agt: " + this.itens.Count().ToString().Right(10) + " S Vinc.: " + this.itens.Sum(x => x.VlSaldoVinculado).ToString("#,##0.00").Left(13);
                    h.tvfootergeral2b.Text = " ".Right(21) + " Com.Pd.: " + this.itens.Sum(x => x.VlPrestacaoContasPendenteComissao).ToString("#,##0.00").Left(13);
                    h.tvfootergeral2c.Text = " ".Right(21) + " Out.Pd.: " + this.itens.Sum(x => x.VlPrestacaoContasPendenteOutros).ToString("#,##0.00").Left(13);
                    h.tvfootergeral3.Text = " ".Right(21) + " Pg Pend: " + ((exibirpgtopendente ? this.itens.Sum(x => x.VlPagamentoPendente).ToString("#,##0.00") : "")).Left(13);
                    h.tvfootergeral4.Text = " ".Right(21) + " Sld Fin: " + ((exibirsldfinalpc ? this.itens.Sum(x => x.VlSaldoFinalPC).ToString("#,##0.00") : "")).Left(13);
                }
            }
            catch (Exception ex)
            {
                // Any error during binding is reported with a toast instead of being thrown to the
                // list view. The view is then returned as far as it got.
                GToast.Show("Erro Load " + ex.Message, true);
            }
            return cview;
        }

        GViewHolder GetViewHolder(View v)
        {
            return v.Tag as GViewHolder;
        }

        /// <summary>
        /// The holder derives from Java.Lang.Object because View.Tag only accepts Java objects in
        /// Xamarin.Android.
        /// </summary>
        class GViewHolder : Java.Lang.Object
        {
            public ContaTesourariaSaldoAgenciaInfo item;
            public TextView tvheaderroteiro, tvconta, tvconta2, tvconta2b, tvconta3, tvconta4, tvfooterroteiro, tvfooterroteiro2, tvfooterroteiro2b, tvfooterroteiro2c, tvfooterroteiro3, tvfooterroteiro4, tvfootergeral, tvfootergeral2, tvfootergeral2b, tvfootergeral2c, tvfootergeral3, tvfootergeral4;
        }
    }
}
