/*
 * Part of the Contexto class that imports supervisor records from the REST API page by page,
 * builds the navigation menu entries shown by the activities, and exposes two settings that notify
 * listeners when set. The supervisor import calls itself with the server's next offset and merges
 * each page into xSupervisoresGeral by SupervisorId. Only after the last page does it save
 * locally, advance SupervisoresTStamp and raise SupervisoresChanged on the UI thread. GetMainMenu
 * and AddComumRightMenu build GDispatcher entries whose visibility lambdas read Ctx's login state
 * each time they are invoked, not when the menu is built. ModoOperacao and ModalidadesEvento raise
 * their change events on every assignment.
 */
using Android.App;
using Android.Content.PM;
using Android.Content.Res;
using Android.Graphics;
using Android.OS;
using Android.Views;
using Android.Widget;
using Newtonsoft.Json;
using BelroVan.Pcl.Dto;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using static Android.Provider.ContactsContract.CommonDataKinds;
using static com.obvovio.droid.agent.GDispatcher;

namespace com.obvovio.droid.agent
{
    public partial class Contexto
    {
        #region supervs

        /// <summary>
        /// Fetches one page of supervisors starting at offsetagt and awaits a call to itself for
        /// the next page until the server reports no more. fase is the number of pages already
        /// fetched, so a caller passing 0 gets toasts numbered 1, 2, 3 and so on. full selects a
        /// complete import instead of an incremental one.
        /// </summary>
        private async Task ImportarSupervisoresFromApiNUI(int offsetagt, int fase, bool full)
        {
            try
            {
                // The incremented value is both shown and passed to the recursive call, so each
                // page's toast is one higher than the previous page's.
                fase++;
                // Posts the progress toast through RunOnUiThread so it runs on the UI thread
                // whichever thread this call is on.
                MainActivity!.RunOnUiThread(() =>
                {
                    GToast.Show("Buscando Supervisores " + fase , true);
                });

                try
                {


                    SupervisorBaseWorkForceReq r = new SupervisorBaseWorkForceReq();

                    // A full import sends the fixed date 2000-01-01 instead of the stored
                    // SupervisoresTStamp, so it does not depend on what was saved by the last run.
                    r.TStamp = full ? new DateTime(2000, 01, 01) : this.SupervisoresTStamp;
                    r.OffSet = offsetagt;
                    // Posts the request with the default compression setting and awaits the typed
                    // SupervisoresBaseWorkForce response. A null response fails at the qr!
                    // dereference below and lands in the inner catch.
                    var responsesocket = await Ctx!.RestClient!.Post<SupervisorBaseWorkForceReq, SupervisoresBaseWorkForce>("api/v1/root/Supervisor/BaseWorkForce", r, true, null, RestClient.ENCompress.Default);
                    SupervisoresBaseWorkForce qr = responsesocket;



                    // qtsupimp is a field, not a local, so it keeps adding up across every page of
                    // the chain. It is not reset here, so the final total also includes whatever
                    // value it held before the first call.
                    qtsupimp += qr!.Supervisores.Count;


                    // Removes any held supervisor whose id is in this page, then appends the page,
                    // so a changed record replaces the old one. Example: the list holds ids 1,2,3
                    // and the page brings 2,4, so the list becomes 1,3,2,4.
                    xSupervisoresGeral!.RemoveAll(x => qr!.Supervisores.FirstOrDefault(y => y.SupervisorId == x.SupervisorId) != null);
                    xSupervisoresGeral!.AddRange(qr!.Supervisores);

                    // A ProximoOffSet of -1 marks the last page. Any other value is the offset the
                    // next request starts from.
                    if (qr.ProximoOffSet != -1)
                    {
                        // Each page adds one nested awaited call. If a later page throws, its own
                        // inner catch shows the error, and the earlier calls skip the else branch.
                        // Nothing is then saved and the stamp is not advanced, although the merged
                        // pages stay in xSupervisoresGeral in memory.
                        await ImportarSupervisoresFromApiNUI(qr.ProximoOffSet, fase, full);
                    }
                    else
                    {
                        // Saves the fully merged list only once, after the last page has been
                        // merged.
                        SaveSupervisoresLocal();
                        // Stores the stamp from the last page's response. The next incremental
                        // import sends it as TStamp.
                        SupervisoresTStamp = qr.TStamp;
                    

                        // The final toast and the SupervisoresChanged event run on the UI thread.
                        // Handlers receive the cumulative qtsupimp count as the argument.
                        MainActivity!.RunOnUiThread(() =>
                        {
                            GToast.Show("Supervisores Atualizados: " + qtsupimp, true);
                            if (SupervisoresChanged != null)
                            {
                                SupervisoresChanged(this, qtsupimp);
                            }

                        });
                    }


                }
                catch (Exception ai)
                {
                    // Catches request and merge failures for this page and shows them with the tag
                    // "Imp Ui2". Because of this catch, callers up the recursion chain never see
                    // the exception.
                    GToast.Show(ai, "Imp Ui2", true, true);
                }

            }
            catch (Exception ai)
            {
                // Outer handler around the page counter and toast setup, reported with the tag
                // "Imp Ui3".
                GToast.Show(ai, "Imp Ui3", true, true);
            }

        }





        #endregion
        #region menu

        /// <summary>
        /// Builds a new list on each call. A null categoriaMenu yields both the product and the
        /// functionality sections. Passing one category yields only that section, plus the "Entrar"
        /// entry, which is added in every case.
        /// </summary>
        public List<GDispatcher> GetMainMenu(GActivity acthost, ENCategoriaMenu? categoriaMenu = null)
        {
            List<GDispatcher> r = new List<GDispatcher>();

            // The login entry always comes first. Its visibility is the inverse of Ctx.HasUsuario,
            // so it disappears once a user is logged in.
            r.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Entrar", Resource.Drawable.key, null, () => { MainActivity!.LogonUI(); }, () => { return Utils.ViewStateTrueVisibleFalseGone(!Ctx!.HasUsuario); }, false, null));

            // Product codes are read from ConfigApp under "mainmenu". When the key is missing, the
            // empty default means no product entries, and only Regras and Ajuda follow.
            List<string> mainmenu = this.ConfigApp!.Load<List<string>>("mainmenu", new List<string>());



            if (categoriaMenu == null || categoriaMenu == ENCategoriaMenu.Produto)
            {
                // Products appear in the order of the stored codes. A repeated code adds its entry
                // twice, and an unrecognised code adds nothing.
                foreach (string menu in mainmenu)
                {
                    // Each product branch is skipped when acthost is already that product's
                    // screen, so the menu never offers the screen it is shown on. AE needs only a
                    // logged-in user. Most other products also require the Permitido flag of the
                    // agent's matching table.
                    if (menu == "AE" && acthost.GetType() != typeof(EmitirRalroZaAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Esportiva", Resource.Drawable.futebol, "TELAEVENTOS_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirRalroZaAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario); }, false, null));
                    }
                    if (menu == "S5" && acthost.GetType() != typeof(EmitirSuper5Act))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Super 5", Resource.Drawable.quininha, "TELAQUININHA_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirSuper5Act)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaQuininha!.Permitido); }, false, null));
                    }
                    if (menu == "S6" && acthost.GetType() != typeof(EmitirSuper6Act))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Super 6", Resource.Drawable.seninha, "TELASENINHA_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirSuper6Act)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaSeninha!.Permitido); }, false, null));
                    }
                    if (menu == "SR" && acthost.GetType() != typeof(EmitirSuperRifaAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Super Show", Resource.Drawable.superrifa, "TELASUPERRIFA_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirSuperRifaAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaSuperRifa!.Permitido); }, false, null));
                    }
                    if (menu == "JB" && acthost.GetType() != typeof(EmitirZooAct))
                    {
                        // The JB entry takes its title and icon from Ctx instead of fixed values.
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, Ctx.TituloProdutoJB(), Ctx.IconeProdutoJB(), "TELAZOO_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirZooAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaZoo!.Permitido); }, false, null));
                    }
                    if (menu == "BI" && acthost.GetType() != typeof(EmitirBingoAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Bingo", Resource.Drawable.bingo, "TELABINGO_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirBingoAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaBingo!.Permitido); }, false, null));
                    }
                    if (menu == "LT" && acthost.GetType() != typeof(EmitirLotinhaAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Lotinha", Resource.Drawable.lotinha, "TELALOTINHA_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirLotinhaAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaLotinha!.Permitido); }, false, null));
                    }
                    if (menu == "LD" && acthost.GetType() != typeof(EmitirLotinhaZenvivikAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Lotinha Zenvivik", Resource.Drawable.lotinhadiv, "TELALOTINHAZENVIVIK_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirLotinhaZenvivikAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaLotinhaZenvivik!.Permitido); }, false, null));
                    }
                    if (menu == "SM" && acthost.GetType() != typeof(EmitirSuperManiaAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Super Mania", Resource.Drawable.supermania, "TELASUPERMANIA_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirSuperManiaAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaSuperMania!.Permitido); }, false, null));
                    }
                    if (menu == "RM" && acthost.GetType() != typeof(EmitirRifaMilharAct))
                    {
                        // The RM, RC, RD and RG entries take their label and icon from the
                        // TipoAposta.ENTipo extension methods.
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, TipoAposta.ENTipo.RM.GetLabel(), TipoAposta.ENTipo.RM.GetIcon(), "TELARIFAMILHAR_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirRifaMilharAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaRifaMilhar!.Permitido); }, false, null));
                    }
                    if (menu == "RC" && acthost.GetType() != typeof(EmitirRifaCentenaAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, TipoAposta.ENTipo.RC.GetLabel(), TipoAposta.ENTipo.RC.GetIcon(), "TELARIFACENTENA_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirRifaCentenaAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaRifaCentena!.Permitido); }, false, null));
                    }
                    if (menu == "RD" && acthost.GetType() != typeof(EmitirRifaDezenaAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, TipoAposta.ENTipo.RD.GetLabel(), TipoAposta.ENTipo.RD.GetIcon(), "TELARIFADEZENA_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirRifaDezenaAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaRifaDezena!.Permitido); }, false, null));
                    }
                    if (menu == "RG" && acthost.GetType() != typeof(EmitirRifaGrupoAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, TipoAposta.ENTipo.RG.GetLabel(), TipoAposta.ENTipo.RG.GetIcon(), "TELARIFAGRUPO_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirRifaGrupoAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaRifaGrupo!.Permitido); }, false, null));
                    }
                    // NCAP opens MarketplaceAct and is gated by PermitidoTerceiros on the agent,
                    // not by a product table.
                    if (menu == "NCAP" && acthost.GetType() != typeof(MarketplaceAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Nacional Cap", Resource.Drawable.nacional_cap, "TELAMPLACE_WF",
                            () =>
                            {

                                Utils.ShowActivity(MainActivity!, typeof(MarketplaceAct));
                            }

                            , () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.PermitidoTerceiros); }, false, null));
                    }
                    if (menu == "KE" && acthost.GetType() != typeof(EmitirKenoAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Keno Zenvivik", Resource.Drawable.keno, "TELAKENO_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirKenoAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaKeno!.Permitido); }, false, null));
                    }
                    if (menu == "QS" && acthost.GetType() != typeof(EmitirQuinaSorteAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Quina Zenvivik", Resource.Drawable.quina_, "TELAQUINASORTE_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirQuinaSorteAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaQuinaSorte!.Permitido); }, false, null));
                    }
                    if (menu == "SS" && acthost.GetType() != typeof(EmitirSenaSorteAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Sena Zenvivik", Resource.Drawable.sena, "TELASENASORTE_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirSenaSorteAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaSenaSorte!.Permitido); }, false, null));
                    }
                    if (menu == "TC" && acthost.GetType() != typeof(EmitirTimeCertoAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Time Certo Zenvivik", Resource.Drawable.time, "TELATIMECERTO_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirTimeCertoAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaTimeCerto!.Permitido); }, false, null));
                    }
                    if (menu == "BN" && acthost.GetType() != typeof(EmitirBolaoDraleroAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Bolão AE", Resource.Drawable.bolao, "TELABOLAO_DRALERO_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirBolaoDraleroAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.TabelaBolaoDralero!.Permitido); }, false, null));
                    }
                    // RF, BD and BC are gated by PermitidoRifa, PermitidoBD and PermitidoBolao on
                    // the agent, not by a product table.
                    if (menu == "RF" && acthost.GetType() != typeof(EmitirRifaAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Rifa", Resource.Drawable.rifa_milhar, "TELARIFA_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirRifaAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.PermitidoRifa); }, false, null));
                    }
                    if (menu == "BD" && acthost.GetType() != typeof(EmitirBolaoDezenaAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Bolão de Dezena", Resource.Drawable.bolao_dezena, "TELABOLAODEZENA_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirBolaoDezenaAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.PermitidoBD); }, false, null));
                    }
                    if (menu == "BC" && acthost.GetType() != typeof(EmitirBolaoAct))
                    {
                        r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Bolão Campeão", Resource.Drawable.bolao_campeao, "TELABOLAO_WF", () => { Utils.ShowActivity(MainActivity!, typeof(EmitirBolaoAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario && Ctx.PadraoAgenteLogado!.PermitidoBolao); }, false, null));
                    }
                }


                // Regras and Ajuda are added after the configured products whatever the "mainmenu"
                // list contains, unless the host is that same screen.
                if (acthost.GetType() != typeof(RegrasAct))
                {
                    r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Regras", Resource.Drawable.regras, "TELAREGRAS_WF", () => { Utils.ShowActivity(MainActivity!, typeof(RegrasAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario); }, false, null));

                }

                if (acthost.GetType() != typeof(AjudaAct))
                {
                    // Ajuda passes no visibility predicate. Every other product-section entry
                    // requires a logged-in user.
                    r.Add(new GDispatcher(ENCategoriaMenu.Produto, "Ajuda", Resource.Drawable.ajuda, "TELAAJUDA_WF", () => { Utils.ShowActivity(MainActivity!, typeof(AjudaAct)); }, null, false, null));
                }
            }













            if (categoriaMenu == null || categoriaMenu == ENCategoriaMenu.Funcionalidade)
            {
                 if (acthost.GetType() != typeof(PainelAgenciaAct) )
                 {
                    // At click time the lambda reads the agency id through the AuthResp chain and
                    // passes it as the "agenciaid" extra. Visibility requires Ctx.HasAgente.
                    r.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Opções da Agência", Resource.Drawable.empresa, null, () => { Utils.ShowActivity(MainActivity!, typeof(PainelAgenciaAct), true, "agenciaid", Ctx!.AuthResp!.ConfigsAgente!.Agencia!.AgenciaId); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasAgente); }, true, null));
                 }
                 if (acthost.GetType() != typeof(SelecionarAgenciaAct))
                 {
                    // Passes SupervisorId converted to a string as "supervisorid". The two
                    // supervisor panel entries below pass it unconverted.
                    r.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Lista de Agências", Resource.Drawable.agencia, null, () => { Utils.ShowActivity(MainActivity!, typeof(SelecionarAgenciaAct), true, "supervisorid", Ctx!.AuthResp!.ConfigsSupervisor!.Supervisor!.SupervisorId.ToString()); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasSupervisor); }, false, null));
                 }

                if (acthost.GetType() != typeof(PainelSupervisorAct) )
                {
                        // This entry and "Opções do Supervisor" both open PainelSupervisorAct and
                        // are skipped together on that host. The Leitura versus Supervisao profile
                        // check decides which of the two is visible, and at most one of them is.
                        r.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Opções do Leiturista", Resource.Drawable.supervisor, null, () => { 
                        
                            Utils.ShowActivity(MainActivity!, typeof(PainelSupervisorAct), true, "supervisorid", Ctx!.AuthResp!.ConfigsSupervisor!.Supervisor!.SupervisorId); 
                        
                        }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasSupervisor && Ctx.AuthResp!.ConfigsSupervisor!.Supervisor!.Perfil == BelroVan.Pcl.Dto.Supervisor.ENPerfil.Leitura); }, false, null));
                }

                if (acthost.GetType() != typeof(SelecionarLeituristaAct) )
                {
                        // Only a supervisor with the Supervisao profile sees this entry. It opens
                        // the list without passing any id.
                        r.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Leituristas", Resource.Drawable.supervisor,
                        
                            null, () => { Utils.ShowActivity(MainActivity!, typeof(SelecionarLeituristaAct), true); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasSupervisor && Ctx.AuthResp!.ConfigsSupervisor!.Supervisor!.Perfil == BelroVan.Pcl.Dto.Supervisor.ENPerfil.Supervisao); }, false, null));
                }

                if (acthost.GetType() != typeof(PainelSupervisorAct))
                {
                    r.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Opções do Supervisor", Resource.Drawable.lider, null, () => { Utils.ShowActivity(MainActivity!, typeof(PainelSupervisorAct), true, "supervisorid", Ctx!.AuthResp!.ConfigsSupervisor!.Supervisor!.SupervisorId); },
                     () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasSupervisor && Ctx.AuthResp!.ConfigsSupervisor!.Supervisor!.Perfil == BelroVan.Pcl.Dto.Supervisor.ENPerfil.Supervisao); }, false, null));
                }
                 
                // Reimpressão has no host check, so it is added on every screen. It reprints
                // through ReimpressaoUltimoDocumento using MainActivity.
                r.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.reimpressao, "REIMPRESSAO_WF", () => { ReimpressaoUltimoDocumento((MainActivity!)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario); }, true, null));

                if (acthost.GetType() != typeof(SelecionarImpressoraAct) )
                {
                        r.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Impressoras", Resource.Drawable.print, null, () => { Utils.ShowActivity(MainActivity!, typeof(SelecionarImpressoraAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario); }, false, null));
                }
                    

                // Logout entry, visible only while a user is logged in.
                r.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Sair da conta", Resource.Drawable.key,  "LOGOUT_WF", () => { 


                    
                    // Closes every activity except the main one before LogOutx runs, so logout
                    // finishes with only the main activity open.
                    Utils.CloseAllActivitiesLessMain(MainActivity!);

                    Ctx!.LogOutx();

                    return ;

                }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasUsuario); }, false, null));

                // Fechar APP has no visibility predicate and calls Finalizar.
                r.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Fechar APP", Resource.Drawable.back, null, () => { Finalizar(); }, null, false, null));

            }

            return r;
        }

        /// <summary>
        /// Appends common entries to the caller's list instead of returning a new one. Navigation
        /// uses act, not MainActivity, and no entry is filtered by the host type. Most entries need
        /// Ctx.HasAgente plus an agent permission flag.
        /// </summary>
        public void AddComumRightMenu(GActivity act, List<GDispatcher> itens)
        {
            itens.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Pagamento de Prêmio", Resource.Drawable.pagamento, "PAGAMENTOAPOSTA_WF", () => { Utils.ShowActivity(act, typeof(PagamentoPremioAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasAgente); }, false, null));
            // Consultar Aposta has no visibility predicate, unlike the other entries added here.
            itens.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Consultar Aposta", Resource.Drawable.ticket, "CONSULTARESULTADOS_WF", () => { Aposta.ConsultarAposta((act)); }, null, false, null));
            // The handler is an async lambda, so the dispatcher's action returns at the first
            // await inside ShowUltimasTransacoes.
            itens.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Últimas Transações", Resource.Drawable.financeiro, null, async () => { await Utils.ShowUltimasTransacoes((act)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasAgente); }, false, null));
            // Shown only to an agent whose profile has PermitidoDepositoCliente.
            itens.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Depósito Site AE", Resource.Drawable.vou_te_pagar, "DEPOSITOCLIENTE_WF", () => { DepositoCliente.Show((act)); }, () =>
            {
                return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasAgente && Ctx.PadraoAgenteLogado!.PermitidoDepositoCliente);
            }, false, null));

            // Saque and Registro are gated by PermitidoSaqueCliente and PermitidoRegistroCliente
            // respectively.
            itens.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Saque Site AE", Resource.Drawable.me_deve, "SAQUECLIENTE_WF",
                () => { SaqueCliente.Show((act)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasAgente && Ctx.PadraoAgenteLogado!.PermitidoSaqueCliente); }, true, null));

            itens.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Registro Site AE", Resource.Drawable.web, "REGISTRARCLIENTE_WF",
                () => { RegistroCliente.Show((act)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasAgente && Ctx.PadraoAgenteLogado!.PermitidoRegistroCliente); }, true, null));
            // Shown to an agent unless the agency's TipoCancelamentoAposta is NaoCancela.
            itens.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Cancelamento de Aposta", Resource.Drawable.cancelamento, "CANCELAMENTOAPOSTA_WF", () => { Utils.ShowActivity(act, typeof(CancelamentoApostaAct)); }, () => { return Utils.ViewStateTrueVisibleFalseGone(Ctx.HasAgente && Ctx.AuthResp!.ConfigsAgente!.Agencia!.TipoCancelamentoAposta != BelroVan.Pcl.Dto.Agencia.ENTipoCancelamentoAposta.NaoCancela); }, true, null));
        }

        #endregion

        #region modooperacao

        /// <summary>
        /// The setter raises ModoOperacaoChanged on every assignment, even when the value is
        /// unchanged.
        /// </summary>
        public ENModoOperacao ModoOperacao
        {
            get
            {
                return pModoOperacao;
            }
            set
            {
                pModoOperacao = value;
                if (ModoOperacaoChanged != null)
                {
                    ModoOperacaoChanged(this, System.EventArgs.Empty);
                }
            }
        }

        public delegate void ModoOperacaoChangedEventHandler(object sender, EventArgs e);
        public event ModoOperacaoChangedEventHandler ModoOperacaoChanged;

        /// <summary>
        /// Normal switches to Treinamento, and any other value, Treinamento included, switches back
        /// to Normal. It goes through the property setter, so ModoOperacaoChanged fires on each
        /// swap.
        /// </summary>
        public void SwapModoTreinamento()
        {
            if (ModoOperacao == ENModoOperacao.Normal)
            {
                ModoOperacao = ENModoOperacao.Treinamento;
            }
            else
            {
                ModoOperacao = ENModoOperacao.Normal;
            }
        }

        #endregion

        #region modalidade evento

        /// <summary>
        /// The setter passes the incoming list to Utils.Resolveww before storing it and raising
        /// ModalidadesEventoChanged. Subscribers therefore see the list as it is after that call.
        /// </summary>
        public List<ModalidadeEvento> ModalidadesEvento
        {
            get
            {
                return pModalidadesEvento;
            }
            set
            {

                Utils.Resolveww(value);

                pModalidadesEvento = value;

                if (ModalidadesEventoChanged != null)
                {
                    ModalidadesEventoChanged(this, System.EventArgs.Empty);
                }
            }
        }

        public delegate void ModalidadesEventoChangedEventHandler(object sender, EventArgs e);
        public event ModalidadesEventoChangedEventHandler ModalidadesEventoChanged;
        #endregion

    }
}
