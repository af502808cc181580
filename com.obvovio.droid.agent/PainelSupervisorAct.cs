/*
 * Shows one supervisor's panel. OnCreate reads the "supervisorid" extra and looks up that
 * supervisor in two places: the logged-in supervisor config first, then the general supervisor
 * list. It then builds a grid of action entries. Some entries are visible only when the viewed
 * supervisor is or is not the logged-in one. It finishes by awaiting ShowDetalhes. ShowDetalhes
 * calls the REST API only when the cache entry "supervisor_<id>" is cleared or Cache.Existe(key,
 * 30) reports it absent. It then always fills the balances and accounts list from the cached copy.
 * The refresh icon calls ShowDetalhes(true), which clears the key first and so forces a fetch.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Graphics;
using Android.OS;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;

using Newtonsoft.Json;

using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Portrait only; listing orientation in ConfigurationChanges stops Android from recreating the
    /// activity on rotation.
    /// </summary>
    [Activity(Label = "Supervisor", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = ConfigChanges.Orientation)]
    public class PainelSupervisorAct : GActivity
    {
        /// <summary>
        /// Refresh icon added to the title bar in OnCreate; a click calls ShowDetalhes(true).
        /// </summary>
        ImageView ivrefreshx;

        public TextView tvnome;
        TextView tvsaldo;
        TextView tvdelay, tvlimsang;
        TextView tvsaldovinculado;
        TextView tvinst;
        /// <summary>
        /// Role label taken from Perfil: "Leiturista" or "Supervisor". It stays "" for any other
        /// profile.
        /// </summary>
        string nmp = "";
        ListView lvpc;
        GridView gvacoes;

        /// <summary>
        /// True when the viewed supervisor is the logged-in one. Reimpressão and Borderô need it
        /// true; Suprimento and Retirada need it false.
        /// </summary>
        Boolean self = true;
        /// <summary>
        /// Allows ShowDetalhes exactly one forced retry when nothing is cached on the first load.
        /// </summary>
        bool primeira = true;
        int SupervisorId;
        SupervisorBaseWorkForce SupervisorWf;
        /// <summary>
        /// Last detail read from the cache. The list click handler indexes its PrestacoesContas, so
        /// it must match the adapter set in ShowDetalhes.
        /// </summary>
        SupervisorDetalhe SupervisorDet;

        /// <summary>
        /// Set in OnCreate to the latest instance created.
        /// </summary>
        public static PainelSupervisorAct Current;

        /// <summary>
        /// Because this is async void, every step is inside the try so that failures surface in a
        /// dialog and are not lost.
        /// </summary>
        protected override async void OnCreate(Bundle bundle)
        {
            try
            {
                base.OnCreate(bundle);

                SetContentView(Resource.Layout.ascreen_painelsupervisor);
                AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));

                PainelSupervisorAct.Current = this;

                this.SetTitulo("Opções Superv/Leit");

                this.ivrefreshx = Utils.CreateImageView(this, Resource.Drawable.nsm_refresh, 40, 40, 8, 10, 0);
                // Inserts the icon just before the last child of the title bar.
                this.xabllroot.AddView(this.ivrefreshx, this.xabllroot.ChildCount - 1);

                this.tvnome = FindViewById<TextView>(Resource.Id.tv_nomesupervisor);
                this.tvnome.Text = "";
                tvsaldo = FindViewById<TextView>(Resource.Id.tv_saldosupervisor);
                this.tvsaldo.Text = "";
                tvdelay = FindViewById<TextView>(Resource.Id.tvdelayx);
                tvdelay.Text = "";
                tvlimsang = FindViewById<TextView>(Resource.Id.tvp2lim);
                tvlimsang.Text = "";
                tvinst = FindViewById<TextView>(Resource.Id.tvinst);
                tvinst.Text = "";
                tvsaldovinculado = FindViewById<TextView>(Resource.Id.tv_saldovinculadosupervisor);
                tvsaldovinculado.Text = "";

                lvpc = FindViewById<ListView>(Resource.Id.lv_prestacoes);

                gvacoes = FindViewById<GridView>(Resource.Id.gvacoes);

                // A missing extra reads as 0 and is rejected. The throw skips all wiring below,
                // leaving the texts empty.
                SupervisorId = this.GetObjeto<int>("supervisorid", 0);
                if (SupervisorId == 0)
                    throw new Exception("Supervisor Não Informado");


                // If there is a logged-in supervisor and its id matches, its config object is used
                // and self is true.
                if (Contexto.Ctx.HasSupervisor && ((SupervisorBaseWorkForce)Contexto.Ctx.AuthResp.ConfigsSupervisor.Supervisor).SupervisorId == SupervisorId)
                {
                    SupervisorWf = Contexto.Ctx.AuthResp.ConfigsSupervisor.Supervisor;
                    self = true;
                }
                else
                {
                    // Otherwise the general list is searched. FirstOrDefault yields null when the
                    // id is absent, and the check below rejects that.
                    SupervisorWf = Contexto.Ctx.xSupervisoresGeral.FirstOrDefault(x => x.SupervisorId == SupervisorId);
                    self = false;
                }

                if (SupervisorWf == null)
                    throw new Exception("Supervisor Não Localizado " + SupervisorId.ToString());


                // Recorded as recent only after the supervisor is found.
                Contexto.Ctx.xAddSupervisorRecente(SupervisorId);

                switch (SupervisorWf.Perfil)
                {
                    case BelroVan.Pcl.Dto.Supervisor.ENPerfil.Leitura: nmp = "Leiturista"; break;
                    case BelroVan.Pcl.Dto.Supervisor.ENPerfil.Supervisao: nmp = "Supervisor"; break;
                }

                tvnome.Text = SupervisorWf.Nome;

                // e.Position indexes SupervisorDet.PrestacoesContas. Any exception, including a
                // null SupervisorDet, is caught and ignored here.
                lvpc.ItemClick += delegate (object s, AdapterView.ItemClickEventArgs e)
                {
                    try
                    {
                        var pcid = SupervisorDet.PrestacoesContas[e.Position].PrestacaoContasId;
                        PrestacaoContas.ShowConsulta(this, pcid);
                    }
                    catch (Exception ex1)
                    {
                    }
                };

                //---------------------------------
                // GridView Menu
                //---------------------------------
                List<GDispatcher> grd = new List<GDispatcher>();

                // Each entry takes a caption, an icon, a string key and a click action. An
                // optional last lambda passes a condition to Utils.ViewStateTrueVisibleFalseGone.
                // Resumo Diário only needs a logged-in supervisor.
                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Resumo Diário", Resource.Drawable.s_resumo, "", () => {
                    Supervisor.ShowResumoDiarioPopup(this, SupervisorWf);
                }, () => Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.HasSupervisor), false));
                
                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Novidades", Resource.Drawable.otherapp_transporte, "TELANEWS_WF", () => {
                          Utils.ShowActivity(this, typeof(NovidadesSupervisorAct));
                }));

                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Jobs", Resource.Drawable.nsm_clock, "JOBS_WF", () => {
                    Contexto.Ctx.ExecutarJobsWeb();
                }));

                // Needs a logged-in supervisor that is also the viewed one.
                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.s_resetar, "REIMPRESSAO_WF", () => {
                    Contexto.Ctx.ReimpressaoUltimoDocumento(this);
                }, () => Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.HasSupervisor && self)));

                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Agências", Resource.Drawable.s_agencias, "", () => {
                    Utils.ShowActivity(this, typeof(SelecionarAgenciaAct), true, "supervisorid", SupervisorId.ToString());
                }, () => Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.HasSupervisor)));
                
                // Repeats the self comparison inline. It opens the bets screen with agenteid "0"
                // plus this supervisor's id.
                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Apostas", Resource.Drawable.nsm_money, "CONSULTARAPOSTAS_WF", () => {
                    Utils.ShowActivity(this, typeof(ConsultaApostasAct), true, "agenteid", "0", "supervisorid", SupervisorId.ToString());
                }, () => Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.HasSupervisor && ((SupervisorBaseWorkForce)Contexto.Ctx.AuthResp.ConfigsSupervisor.Supervisor).SupervisorId == SupervisorId)));

                // Passes the logged-in supervisor first and the viewed one second. Needs a
                // Supervisao profile and a different supervisor.
                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Suprimento", Resource.Drawable.s_paymentssuprimento, "CRIARSUPRIMENTO_WF", () => {
                    Transferencia.CriarTransferencia(this, "Suprimento", Contexto.Ctx.AuthResp.ConfigsSupervisor.Supervisor, SupervisorWf);
                }, () => Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.HasSupervisor && ((SupervisorBaseWorkForce)Contexto.Ctx.AuthResp.ConfigsSupervisor.Supervisor).Perfil == BelroVan.Pcl.Dto.Supervisor.ENPerfil.Supervisao && !self)));
                
                // Same condition as Suprimento, but passes the two supervisors in the opposite
                // order.
                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Retirada", Resource.Drawable.s_paymentconta, "CRIARRETIRADA_WF", () => {
                    Transferencia.CriarTransferencia(this, "Retirada", SupervisorWf, Contexto.Ctx.AuthResp.ConfigsSupervisor.Supervisor);
                }, () => Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.HasSupervisor && ((SupervisorBaseWorkForce)Contexto.Ctx.AuthResp.ConfigsSupervisor.Supervisor).Perfil == BelroVan.Pcl.Dto.Supervisor.ENPerfil.Supervisao && !self)));
                
                // Visible only when the logged-in user's id equals the viewed SupervisorId.
                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Alterar Senha", Resource.Drawable.s_lock, "", () => {
                    Utils.AlterarSenhax(this, "", false);
                }, () => Utils.ViewStateTrueVisibleFalseGone(SupervisorWf != null && Contexto.Ctx.HasSupervisor && Contexto.Ctx.AuthResp.Identidade.UsuarioId == SupervisorId)));
                
                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Saldo Agência", Resource.Drawable.s_sangria, "CONSULTARSALDOAGENCIA_WF", () => {
                    Utils.ShowActivity(this, typeof(ConsultaContaTesourariaSaldoAgenciaAct), true, "supervisorid", SupervisorId.ToString());
                }));
                
                // The second party is null. Needs at least one enabled treasury account.
                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Transferência", Resource.Drawable.s_paymentstransferencia, "CRIARTRANSF_WF", () => {
                    Transferencia.CriarTransferencia(this, "Transferência", SupervisorWf, null);
                }, () => Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.HasSupervisor && Contexto.Ctx.AuthResp.ConfigsUsuario.ContasTesourariaHabilitadas.Count > 0)));
                
                // Passes the SupervisorWf object itself under the key "SupervisorDetalhe". Needs
                // self and at least one enabled treasury account.
                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Borderô", Resource.Drawable.s_mobfechamentodia, "CRIARBORDERO_WF", () => {
                    Utils.ShowActivity(this, typeof(CriarBorderoSupervisorsAct), true, "SupervisorDetalhe", SupervisorWf);
                }, () => Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.HasSupervisor && self && Contexto.Ctx.AuthResp.ConfigsUsuario.ContasTesourariaHabilitadas.Count > 0)));

                gvacoes.Adapter = new GridGenericMenuAdp(this, (List<GDispatcher>)grd);

                // The refresh icon clears the cache entry, so a click always goes to the API.
                ivrefreshx.Click += async delegate
                {
                    await this.ShowDetalhes(true);
                };

                await this.ShowDetalhes(false);

            }
            catch (Exception f)
            {
                GDialog.ShowErrorx(f, "", "", false);
            }

        }

        /// <summary>
        /// loc records the last step reached; the catch below appends it to the error toast. Flow:
        /// optional clear, fetch if absent, load from cache, one retry if empty, then fill the
        /// views.
        /// </summary>
        public async Task ShowDetalhes(bool refresh)
        {
            string loc = "a";
            try
            {
                if (refresh)
                    Contexto.Ctx.Cache.Clear("supervisor_" + SupervisorWf.SupervisorId.ToString());

                loc = "b";
                // The call is made only when Existe with 30 returns false for this key.
                if (!Contexto.Ctx.Cache.Existe("supervisor_" + SupervisorWf.SupervisorId.ToString(), 30))
                {
                    loc = "c";
                    try
                    {
                        GToast.Show("Atualizando " + this.Title, true);

                        // The URL is the supervisor id plus the segment from
                        // Utils.GetNested("#pcontas#obs1#"). A failed fetch only shows a toast,
                        // and the method goes on to read whatever the cache holds.
                        SupervisorDet = await Contexto.Ctx.RestClient.Get<SupervisorDetalhe>("api/v1/root/Supervisor/Detalhe/" + SupervisorId.ToString() + "/" + Utils.GetNested("#pcontas#obs1#"), true);

                        Contexto.Ctx.Cache.Add("supervisor_" + SupervisorWf.SupervisorId.ToString(), SupervisorDet);
                    }
                    catch (Exception ex1)
                    {
                        GToast.Show("Erro Carregando Detalhes do Supervisor" + ex1.Message, true);
                    }

                    loc = "d";
                }

                loc = "e";
                tvdelay.Text = "";

                // ts is passed by ref so Load can set it. If Load leaves it unchanged, the label
                // shows a moment one year before now.
                var ts = DateTime.Now.AddYears(-1);

                loc = "f";
                // Reads from the cache even right after a fetch, so the screen always shows the
                // cached copy. SupervisorId and SupervisorWf.SupervisorId are equal by the lookup
                // in OnCreate, so the keys match.
                SupervisorDet = Contexto.Ctx.Cache.Load<SupervisorDetalhe>("supervisor_" + SupervisorId.ToString(), ref ts);

                loc = "g";
                tvdelay.Text = "Em " + ts.ToString("dd/MM HH:mm");

                loc = "h";
                // Only on the first call: primeira is cleared before the recursive call, so an
                // empty result cannot trigger further retries.
                if (primeira && SupervisorDet == null)
                {
                    primeira = false;
                    await this.ShowDetalhes(true);
                    return;
                }

                loc = "i";
                //----------------------
                // Detalhes
                //----------------------
                if (SupervisorDet != null)
                {
                    loc = "i1";
                    // "#,##0.00" gives two decimals with grouping; 1234.5 becomes 1234.50 with the
                    // current culture's separators.
                    this.tvsaldo.Text = "R$ " + SupervisorDet.VlSaldo.ToString("#,##0.00");
                    loc = "i2";
                    tvlimsang.Text = "R$ " + SupervisorDet.VlLimiteSangria.ToString("#,##0.00");

                    loc = "i3";
                    loc = "i4";
                    tvinst.Text = SupervisorDet.ObservacaoTela;
                    tvsaldovinculado.Text = "R$ " + SupervisorDet.VlSaldoVinculado.ToString("#,##0.00");

                    loc = "i5";
                    lvpc.Adapter = new SupervisorDetalhePrestacaoContasAdp(this, SupervisorDet.PrestacoesContas);
                    loc = "i6";
                }
                else
                {
                    // No detail available: the texts are blanked and an empty list is bound in
                    // place of the old one.
                    loc = "i11";
                    this.tvsaldo.Text = "";
                    loc = "i12";
                    this.tvlimsang.Text = "";
                    tvinst.Text = "";

                    loc = "i13";
                    lvpc.Adapter = new SupervisorDetalhePrestacaoContasAdp(this, new List<SupervisorDetalhePrestacaoContas>());
                    loc = "i14";

                }

                // The action grid adapter is notified after every load, whether or not detail was
                // found.
                loc = "l";
                ((GridGenericMenuAdp)gvacoes.Adapter).NotifyDataSetChanged();
                loc = "m";

            }
            catch (Exception ex)
            {
                // Example: a failure while binding the list shows "i5" in the toast.
                GToast.Show("Erro Carregando Detalhes do Supervisor " + loc + " " + ex.Message, true);
            }
        }


    }
}
