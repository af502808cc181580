/*
 * Resolves the agency named by the "agenciaid" extra, then shows its name, a settlement list and a
 * grid of actions. The balances and the list come from ShowDetalhes, which reads the details from
 * the app's cache and fetches them from the server when the cache has no usable entry. Several
 * grid items decide their visibility from the user's role and from AgenciaDet, so every load ends
 * by notifying the grid. Any exception in OnCreate, including a missing or unknown agency, is
 * shown in an error dialog.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Views;
using Android.Widget;

using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// The agency's panel: its balances, its settlements and a grid of the agency's jobs, opened
    /// with the "agenciaid" extra by the agent's menu and by the supervisor's agency list.
    /// </summary>
    [Activity(Label = "Agência", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = ConfigChanges.Orientation)]
    public class PainelAgenciaAct : GActivity
    {
        /// <summary>
        /// Refresh icon in the title bar; a tap forces a new fetch through ShowDetalhes(true).
        /// </summary>
        ImageView ivrefreshx;

        TextView tvnome;
        TextView tvsaldo;
        TextView tvsaldovinculado;
        TextView tvlimite;
        TextView tvdisponivel;
        /// <summary>
        /// Shows when the loaded details were stored, from the time Cache.Load returns.
        /// </summary>
        TextView tvdelay;
        ListView lvpc;
        GridView gvacoes;

        /// <summary>
        /// Allows one forced refetch when a load finds nothing; it is cleared only in that branch
        /// of ShowDetalhes.
        /// </summary>
        bool primeira = true;
        /// <summary>
        /// Zero means the extra was absent, and OnCreate throws on it.
        /// </summary>
        public int AgenciaId;
        public AgenciaBaseWorkForceII AgenciaWf;
        /// <summary>
        /// Null until a load succeeds; the list click, both agreement items and their visibility
        /// checks read it.
        /// </summary>
        AgenciaDetalhe AgenciaDet;

        /// <summary>
        /// The most recently created panel, refreshed by jobs that change the agency elsewhere.
        /// </summary>
        public static PainelAgenciaAct Current;

        /// <summary>
        /// The try also wraps the awaited first load, so a failure after the await still reaches
        /// the error dialog.
        /// </summary>
        protected override async void OnCreate(Bundle bundle)
        {
            try
            {
                base.OnCreate(bundle);

                SetContentView(Resource.Layout.ascreen_painelagencia);
                AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));

                // Each new panel replaces the previous one here, even if its agency later fails to
                // resolve.
                PainelAgenciaAct.Current = this;

                this.SetTitulo("Opções da Agência");

                // Icon of 40 by 40 dp with 8 dp padding and a 10 dp left margin, inserted before
                // the title bar's last child so that child stays at the end.
                this.ivrefreshx = Utils.CreateImageView(this, Resource.Drawable.nsm_refresh, 40, 40, 8, 10, 0);
                this.xabllroot.AddView(this.ivrefreshx, this.xabllroot.ChildCount - 1);

                tvnome = FindViewById<TextView>(Resource.Id.tv_nomeagencia);
                tvsaldo = FindViewById<TextView>(Resource.Id.tv_saldoagencia);
                tvsaldovinculado = FindViewById<TextView>(Resource.Id.tv_saldovinculadoagencia);
                tvlimite = FindViewById<TextView>(Resource.Id.tv_limiteagencia);
                tvdisponivel = FindViewById<TextView>(Resource.Id.tv_disponivelagencia);
                tvdelay = FindViewById<TextView>(Resource.Id.tvdelayx);
                tvnome.Text = "";
                tvsaldo.Text = "";
                tvsaldovinculado.Text = "";
                tvlimite.Text = "";
                tvdisponivel.Text = "";
                tvdelay.Text = "";

                lvpc = FindViewById<ListView>(Resource.Id.lv_prestacoes);
                gvacoes = FindViewById<GridView>(Resource.Id.gvacoes);

                // Reads the JSON extra written by Utils.ShowActivity, with 0 when it is absent.
                AgenciaId = this.GetObjeto<int>("agenciaid", 0);
                if (AgenciaId == 0)
                    throw new Exception("Agência Não Informada");

                // The agent's own agency comes from its login; a supervisor's from the agencies
                // loaded for him.
                if (Contexto.Ctx.HasAgente && Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId == AgenciaId)
                    AgenciaWf = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia;
                else
                    AgenciaWf = Contexto.Ctx.xAgenciasGeral.FirstOrDefault(x => x.AgenciaId == AgenciaId);

                // A supervisor whose loaded agencies lack this id also ends here.
                if (AgenciaWf == null)
                    throw new Exception("Agência Não Localizada " + AgenciaId.ToString());

                Contexto.Ctx.xAddAgenciaRecente(AgenciaId);

                tvnome.Text = AgenciaWf.Nome;

                lvpc.ItemClick += delegate (object s, AdapterView.ItemClickEventArgs e)
                {
                    try
                    {
                        // Position indexes PrestacoesContas in the order the list adapter was
                        // built from; any exception from the lookup or the consulta is swallowed,
                        // so a tap never closes the screen.
                        PrestacaoContas.ShowConsulta(this, (long)AgenciaDet.PrestacoesContas[e.Position].PrestacaoContasId);
                    }
                    catch (Exception ex1)
                    {
                    }
                };

                //---------------------------------
                // GridView Menu
                //---------------------------------
                List<GDispatcher> grd = new List<GDispatcher>();

                // Where a last lambda is given it returns Visible or Gone: Apanha, Suprimento,
                // Retirada and Alterar Limite need a supervisor, Configurar an agent; this item
                // and Reimpressão have none.
                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Prestação de Contas", Resource.Drawable.s_mobfechamentodia, "", () => {
                    // Passes AgenciaWf as JSON under the extra name "AgenciaDetalhe"; nova true
                    // starts a new screen rather than bringing an open one to the front.
                    Utils.ShowActivity(this, typeof(CriarPrestacaoContasAct), true, "AgenciaDetalhe", AgenciaWf);
                }));

                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Apanha", Resource.Drawable.s_resumo, "", async () => {
                    await PrestacaoContas.Apanha(this, AgenciaWf);
                }, () => Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.HasSupervisor)));

                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Suprimento", Resource.Drawable.s_paymentssuprimento, "CRIARSUPRIMENTO_WF", () => {
                    Suprimento.CriarSuprimento(this, AgenciaWf);
                }, () => Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.HasSupervisor)));

                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Retirada", Resource.Drawable.s_paymentconta, "CRIARRETIRADA_WF", () => {
                    Retirada.CriarRetirada(this, AgenciaWf);
                }, () => Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.HasSupervisor)));

                // Both agreement items need the loaded details.
                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Acordo", Resource.Drawable.s_sangria, "", () => {
                    AcordoAgencia.CriarAcordo(this, AgenciaWf, AgenciaDet);
                }, () => Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.HasSupervisor && AgenciaDet != null)));

                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Acordos", Resource.Drawable.financeiro, "", () => {
                    // Visible only when loaded details hold at least one agreement.
                    AcordoAgencia.ShowDetalheAcordo(this, AgenciaDet);
                }, () => Utils.ViewStateTrueVisibleFalseGone(AgenciaDet != null && AgenciaDet.Acordos != null && AgenciaDet.Acordos.Count > 0)));

                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Alterar Limite", Resource.Drawable.s_lock, "", () => {
                    Agencia.AlterarLimite(this);
                }, () => Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.HasSupervisor)));

                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Configurar", Resource.Drawable.empresa, "", () => {
                    Agente.Configurar(this);
                }, () => Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.HasAgente)));

                grd.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.s_resetar, "REIMPRESSAO_WF", () => {
                    Contexto.Ctx.ReimpressaoUltimoDocumento(this);
                }));

                gvacoes.Adapter = new GridGenericMenuAdp(this, grd);

                ivrefreshx.Click += async delegate
                {
                    // A refresh clears the cache entry first, so it always fetches.
                    await this.ShowDetalhes(true);
                };

                // The first load uses the cache entry when there is one and fetches otherwise.
                await this.ShowDetalhes(false);
            }
            catch (Exception f)
            {
                GDialog.ShowErrorx(f, "", "", false);
            }
        }

        /// <summary>
        /// Details are cached under "agencia_&lt;id&gt;", the key PrestacaoContas.Apanha also
        /// fills; refresh drops the cache and fetches again.
        /// </summary>
        public async Task ShowDetalhes(bool refresh)
        {
            // loc records the last step reached, a to e, and is added to the outer toast to show
            // where a failure happened.
            string loc = "a";
            try
            {
                if (refresh)
                    Contexto.Ctx.Cache.Clear("agencia_" + AgenciaId.ToString());

                loc = "b";
                // Existe is asked with 30 as its limit; when it reports no entry, the details are
                // fetched and stored under the same key.
                if (!Contexto.Ctx.Cache.Existe("agencia_" + AgenciaId.ToString(), 30))
                {
                    try
                    {
                        GToast.Show("Atualizando " + this.Title, true);
                        var det = await Contexto.Ctx.RestClient.Get<AgenciaDetalhe>("api/v1/root/Agencia/Detalhe/" + AgenciaId.ToString() + "/" + Utils.GetNested("#pcontas#endereco#acordos#materiais#apanhas#"), true);
                        Contexto.Ctx.Cache.Add("agencia_" + AgenciaId.ToString(), det);
                    }
                    catch (Exception ex1)
                    {
                        // A failed fetch is only reported; the code goes on to read whatever the
                        // cache still holds, which after a refresh's Clear is nothing.
                        GToast.Show("Erro Carregando Detalhes da Agência" + ex1.Message, true);
                    }
                }

                loc = "c";
                // ts starts a year in the past and is passed by ref so Load can set it to the
                // entry's time; the label shows whatever ts holds after the call.
                var ts = DateTime.Now.AddYears(-1);
                AgenciaDet = Contexto.Ctx.Cache.Load<AgenciaDetalhe>("agencia_" + AgenciaId.ToString(), ref ts);
                tvdelay.Text = "Em " + ts.ToString("dd/MM HH:mm");

                // Example: the first load and its fetch both fail, so primeira is cleared and one
                // refresh follows; the inner call cannot recurse again. After a successful first
                // load primeira stays true, so a later failed refresh may still recurse once.
                if (primeira && AgenciaDet == null)
                {
                    primeira = false;
                    await this.ShowDetalhes(true);
                    return;
                }

                loc = "d";
                if (AgenciaDet != null)
                {
                    tvsaldo.Text = "R$ " + AgenciaDet.VlSaldo.ToString("#,##0.00");
                    tvsaldovinculado.Text = "R$ " + AgenciaDet.VlSaldoVinculado.ToString("#,##0.00");
                    // Shown as base limit plus extra limit.
                    tvlimite.Text = "R$ " + AgenciaDet.VlLimite.ToString("#,##0.00") + " + " + AgenciaDet.VlLimiteExtra.ToString("#,##0.00");
                    tvdisponivel.Text = "R$ " + AgenciaDet.VlDisponivel.ToString("#,##0.00");
                    // An absent list becomes empty, so the list adapter and the click handler
                    // index a list instead of null.
                    if (AgenciaDet.PrestacoesContas == null)
                        AgenciaDet.PrestacoesContas = new List<AgenciaDetalhePrestacaoContas>();
                    // Each row holds emission date and time, the settlement id and the final
                    // balance, in PrestacoesContas' order.
                    lvpc.Adapter = new ArrayAdapter<string>(this, Resource.Layout.adp_text_view, AgenciaDet.PrestacoesContas.Select(x => x.Emissao.ToString("dd/MM/yy HH:mm") + " " + ((long)x.PrestacaoContasId).ToString() + " " + x.VlSaldoFinal.ToString("#,##0.00").Left(12, " ")).ToArray());
                }
                else
                {
                    // Without details the figures and the list are blanked, so values from an
                    // earlier load do not stay on screen.
                    tvsaldo.Text = "";
                    tvsaldovinculado.Text = "";
                    tvlimite.Text = "";
                    tvdisponivel.Text = "";
                    lvpc.Adapter = new ArrayAdapter<string>(this, Resource.Layout.adp_text_view, new string[0]);
                }

                // The grid is told its data changed so each item's visibility function is asked
                // again with the new AgenciaDet.
                loc = "e";
                ((GridGenericMenuAdp)gvacoes.Adapter).NotifyDataSetChanged();
            }
            catch (Exception ex)
            {
                // Reports the step letter in loc with the message; the screen keeps what it showed
                // before the failure.
                GToast.Show("Erro Carregando Detalhes da Agência " + loc + " " + ex.Message, true);
            }
        }
    }
}
