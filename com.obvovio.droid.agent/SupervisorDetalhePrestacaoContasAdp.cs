/*
 * Adapter that shows a supervisor's account-settlement records as rows of issue date, name, record
 * id and opening and closing balances. Only the first row shows the column header.
 */
using System.Collections.Generic;

using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;

using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	public class SupervisorDetalhePrestacaoContasAdp : BaseAdapter<SupervisorDetalhePrestacaoContas>
    {
        GActivity Act;

        List<SupervisorDetalhePrestacaoContas> Itens;

        public SupervisorDetalhePrestacaoContasAdp(GActivity actm, 
                                    List<SupervisorDetalhePrestacaoContas> itenss)
        {
            Act = actm;
            Itens = itenss;
        }

        public override long GetItemId(int position)
        {
            return position;
        }

        public override SupervisorDetalhePrestacaoContas this[int position]
        {
            get
            {
                return Itens[position];
            }
        }

        public override int Count
        {
            get
            {
                return Itens.Count;
            }
        }
        public override View GetView(int position, View cview, ViewGroup parent)
        {
            SupervisorDetalhePrestacaoContas di = Itens[position];

            // A fresh view is inflated for every row, and no recycled view is reused. As a result,
            // the header visibility set below is always correct for the row it is on.
            cview = Act.LayoutInflater.Inflate(Resource.Layout.lt_supervisor_detalhe_prestacaocontas_item,
                    null);

            var llheader = (LinearLayout)cview.FindViewById(Resource.Id.llheader);
            // Only position 0 shows the header, so the header scrolls away with the first row.
            llheader.Visibility = Utils.ViewStateTrueVisibleFalseGone(position == 0);
                        
            // Day, month and two-digit year, such as "05/03/24".
            cview.FindViewById<TextView>(Resource.Id.tvemissao).Text = di.Emissao.ToString("dd/MM/yy");

            cview.FindViewById<TextView>(Resource.Id.tvnome).Text = di.Nome;
            cview.FindViewById<TextView>(Resource.Id.tvcontaf).Text = di.PrestacaoContasId.ToString();

            // Balances use grouping and two decimals; 1234.5 shows as "1,234.50" under a culture
            // that uses a comma for thousands.
            cview.FindViewById<TextView>(Resource.Id.tvsaldoi).Text = di.VlSaldoInicial.ToString("#,##0.00");
            cview.FindViewById<TextView>(Resource.Id.tvsaldof).Text = di.VlSaldoFinal.ToString("#,##0.00");

            return cview;
        }
    }
}
