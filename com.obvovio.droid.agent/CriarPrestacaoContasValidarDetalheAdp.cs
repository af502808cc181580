/*
 * Shows a filtered subset of act.Cpc.Pc.Detalhes in a ListView and lets the user tap rows to
 * toggle whether each entry counts as executed. The constructor builds the filtered list once,
 * binds itself as the adapter and wires the tap handler. Each tap edits the shared detail object
 * in place, repaints the rows, asks act.Cpc to recalculate and refreshes the two total labels.
 * Rows reuse a view holder kept in each view's Tag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android;
using Android.App;
using Android.Content;
using Android.Views;
using Android.Widget;
using Android.OS;
using BelroVan.Pcl.Dto;
using Newtonsoft.Json;
using Java.Lang;

namespace com.obvovio.droid.agent
{
    public class CriarPrestacaoContasValidarDetalheAdp : BaseAdapter<PrestacaoContasDetalhe>
    {
        CriarPrestacaoContasAct act;
        ListView lv;
        TextView tvinf, tvval;

        class PrestacaoContasValidarDetalheViewHolder : Java.Lang.Object
        {
            public PrestacaoContasDetalhe d;
            public TextView tvhistorico;
            public TextView tvvalor;
        }

        List<PrestacaoContasDetalhe> DetalhesFiltrados;

        public CriarPrestacaoContasValidarDetalheAdp(CriarPrestacaoContasAct act, ListView lv, TextView inf, TextView val)
        {
            this.act = act;
            this.lv = lv;
            this.tvinf = inf;
            this.tvval = val;
            // Keeps only entries with EventoTesourariaId 5 whose absolute Valor reaches
            // act.PadraoAgente.ValidarPagamentoPremioAcimaDe and whose Historico lacks "#D:C#".
            // They are sorted by absolute value, then by LancamentoTesourariaId. The list holds
            // the same objects as Detalhes, so toggles here change the data that Calcular reads.
            DetalhesFiltrados = act.Cpc.Pc.Detalhes
                .Where(x => x.EventoTesourariaId == 5 && x.Valor.Abs() >= act.PadraoAgente.ValidarPagamentoPremioAcimaDe && x.Historico.IndexOf("#D:C#") == -1)
                .OrderBy(x => x.Valor.Abs()).ThenBy(x => x.LancamentoTesourariaId).ToList();
            this.lv.Adapter = this;
            this.lv.ItemClick += delegate (object s, AdapterView.ItemClickEventArgs e)
            {
                var d = this[e.Position];
                if (d.Historico.IndexOf("#D:C#") != -1)
                {
                    GToast.Show("Aposta compartilhada - não permitido desmarcar", true);
                    return;
                }
                // Unmarking an entry stores the "DOC NAO APRESENTADO" note, and marking it clears
                // the note, so Observacao always matches the flag after a tap.
                if (d.Executado)
                {
                    d.Executado = false;
                    d.Observacao = "DOC NAO APRESENTADO";
                }
                else
                {
                    d.Executado = true;
                    d.Observacao = "";
                }
                // The flag is already changed when these run. The repaint picks up the new row
                // color, and Calcular recomputes from the updated object before the labels are
                // rebuilt.
                NotifyDataSetChanged();
                act.Cpc.Calcular();
                AtualizarTot();
            };
            // Fills the labels at construction so they are correct before the first tap.
            AtualizarTot();
        }

        public override int Count
        {
            get
            {
                return DetalhesFiltrados.Count();
            }
        }

        public override PrestacaoContasDetalhe this[int position]
        {
            get
            {
                return DetalhesFiltrados[position];
            }
        }

        public override long GetItemId(int position)
        {
            // Positions serve as ids, which holds because DetalhesFiltrados is never rebuilt after
            // construction.
            return position;
        }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            // xpto records the last step reached, so the error toast shows where GetView failed.
            // After an exception the view is still returned as far as it was filled.
            var xpto = "a01";
            var novo = cview == null;
            PrestacaoContasDetalhe d = this[position];

            try
            {
                xpto = "a02";
                PrestacaoContasValidarDetalheViewHolder view;
                if (novo)
                {
                    xpto = "a03";
                    cview = act.LayoutInflater.Inflate(Resource.Layout.PrestacaoContasValidarDetalheRow, null);
                    view = new PrestacaoContasValidarDetalheViewHolder();
                    cview.Tag = view;

                    view.tvhistorico = cview.FindViewById<TextView>(Resource.Id.tvhistorico);
                    view.tvvalor = cview.FindViewById<TextView>(Resource.Id.tvvalor);
                }
                else
                {
                    xpto = "a05";
                    view = (PrestacaoContasValidarDetalheViewHolder)cview.Tag;
                }

                xpto = "a06";
                view.d = d;

                // The date shows as day/month/two-digit year, followed by ApostaId shaped by Left
                // with 13 and a space.
                view.tvhistorico.Text = d.Data.ToString("dd/MM/yy") + " " + d.ApostaId.ToString().Left(13, " ");
                view.tvvalor.Text = d.Valor.Abs().ToString("#,##0.00");
                // A green background marks an executed entry and red marks one that is not
                // executed.
                if (d.Executado)
                {
                    view.tvvalor.SetBackgroundColor(Android.Graphics.Color.Green);
                }
                else
                {
                    view.tvvalor.SetBackgroundColor(Android.Graphics.Color.Red);
                }

                xpto = "a99";
            }
            catch (System.Exception ex)
            {
                GToast.Show("Erro Load " + ex.Message + " " + xpto, true);
            }
            return cview;
        }

        PrestacaoContasValidarDetalheViewHolder GetViewHolder(View v)
        {
            return v.Tag as PrestacaoContasValidarDetalheViewHolder;
        }

        /// <summary>
        /// Sums the signed values and takes Abs only at the end. For example, with values -100 and
        /// -50 and only the first executed, tvinf shows 150.00/2 and tvval shows 100.00/1.
        /// Separators follow the current culture.
        /// </summary>
        void AtualizarTot()
        {
            decimal virtval = 0;
            var virqtd = 0;
            decimal velval = 0;
            var flt = 0;
            foreach (var d in DetalhesFiltrados)
            {
                virtval += d.Valor;
                virqtd++;
                if (d.Executado)
                {
                    velval += d.Valor;
                    flt++;
                }
            }
            tvinf.Text = virtval.Abs().ToString("#,##0.00") + "/" + virqtd.ToString("n0");
            tvval.Text = velval.Abs().ToString("#,##0.00") + "/" + flt.ToString("n0");
        }

    }
}
