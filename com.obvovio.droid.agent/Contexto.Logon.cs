/*
 * Signs an agent in and out on the shared Contexto and answers permission questions from the
 * stored authentication response. xLogOn builds an auth request and, when caching is on, reloads
 * the cached configuration sets from ConfigApp in parallel so their stored hashes or timestamps go
 * out with the request. It then posts the request, merges the reply with those cached sets, writes
 * the fresh parts back to the cache and installs the result as AuthResp. AfterLogOn reads
 * AuthResp, so it needs a completed xLogOn first. LogOutx clears the session, and both it and
 * xLogOn raise LogOnOutFinishedx so listeners can refresh.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Android.Widget;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    public partial class Contexto
    {
        /// <summary>
        /// Handler signature for LogOnOutFinishedx; the EventArgs passed carries no data.
        /// </summary>
        public delegate void LogOnOutFinishedxEventHandler(object sender, EventArgs e);
        /// <summary>
        /// Raised near the end of a successful xLogOn that is not a factory restore, and by every
        /// LogOutx call, so subscribers see both sign-in and sign-out through this one event.
        /// </summary>
        public event LogOnOutFinishedxEventHandler LogOnOutFinishedx;

        /// <summary>
        /// PermissaoLiberada, Titulo and xLogOn use this as the test for a signed-in user; it needs
        /// AuthResp, its Identidade and a non-empty LoginId.
        /// </summary>
        public bool HasUsuario
        {
            get { return AuthResp != null && AuthResp.Identidade != null && AuthResp.Identidade.LoginId.Length > 0; }
        }

        /// <summary>
        /// True whenever GrupoRifa returns anything other than the empty string, which it returns
        /// before logon and for users without agent configs.
        /// </summary>
        public bool isGrupoRifaAgencia
        {
            get
            {
                return GrupoRifa != "";
            }
        }

        /// <summary>
        /// Comes from the GRPRIFA entry in the agency's TagInterno, read through Utils.GetTagValue
        /// with "" passed as the fallback.
        /// </summary>
        public string GrupoRifa
        {
            get
            {
                if (AuthResp != null && AuthResp.ConfigsAgente != null)
                {
                    return BelroVan.Pcl.Dto.Utils.GetTagValue(AuthResp.ConfigsAgente.Agencia.TagInterno, "GRPRIFA", "");
                }
                else
                {
                    return "";
                }
            }
        }

        /// <summary>
        /// Checks run in a fixed order. An empty permission name always passes. With no user, every
        /// other name fails. A name in the inactive list fails. Administrators then pass, and
        /// anyone else needs the name in Permissoes. Both sides are lowercased, so "Vender" matches
        /// "vender".
        /// </summary>
        public bool PermissaoLiberada(string perm)
        {
            if (perm == "")
            {
                return true;
            }
            if (HasUsuario == false)
            {
                return false;

            }

            // The inactive list is checked before Administrador, so an inactivated permission is
            // refused even to administrators.
            if (AuthResp.PermissoesInativas.FirstOrDefault(x => x.ToLower() == perm.ToLower()) != null)
            {
                return false;
            }
            if (AuthResp.Identidade.Administrador)
            {
                return true;
            }
            return AuthResp.Identidade.Permissoes.FirstOrDefault(x => x.ToLower() == perm.ToLower()) != null;
        }

        /// <summary>
        /// cached decides whether stored configuration sets are reused and their versions sent.
        /// restorefactory forces cached off and, after the post, skips applying the reply, so the
        /// context keeps no session from that call. Any failure is rethrown wrapped with an "Erro
        /// na Autenticação" prefix.
        /// </summary>
        public async Task xLogOn(string login, string senha, string url, int timeoutseg, bool cached, bool restorefactory)
        {
            // l holds a label for the current stage and is updated as the method advances.
            string l = "em logou";
            // inLogon is set here and is only reset by AfterLogOn.
            inLogon = true;
            // Signing in over an existing user signs that user out first, which clears AuthResp
            // and raises LogOnOutFinishedx.
            if (HasUsuario)
            {
                LogOutx();
            }
            try
            {
                if (restorefactory)
                {
                    cached = false;
                }
                l = "em internet";

                // Per-user cache keys hash the app version plus the upper-cased login, so a
                // different login or app version reads different entries and login case does not
                // matter.
                string hashlogin = Utils.GerarMD5Hash(AppVersao + login.ToUpper());
                // Keys for the shared sets (modalities, route modalities, routes, agent patterns,
                // odd groups) hash only the app version, so every login on the device shares them.
                string hashapp = Utils.GerarMD5Hash(AppVersao);
                l = "em areq";
                // areq is a field, so the cache-loading tasks below can fill in its hash and
                // timestamp properties.
                areq = new AuthReqWorkForceIV();
                areq.SOId = BelroVan.Pcl.Dto.Sessao.ENSO.Android;
                areq.SOVersao = Utils.GetSOVersao();
                areq.AppId = AppId;
                areq.AppToken = AppToken;
                areq.AppVersao = AppVersao;
                areq.Login = login;
                areq.Senha2 = senha;
                areq.UtcOffSetS = BelroVan.Pcl.Dto.Utils.LocaUtcOffSetS();

                // Login, password and url are saved before the request is sent, so they persist
                // even when authentication fails.
                ConfigApp.Save("login", login, true);
                ConfigApp.Save("senha", senha, true);
                ConfigApp.Save("url", url, true);
                // These hold the cached sets; they stay null when cached is false or an entry is
                // missing, and later serve as the fallback when the reply leaves a set out.
                ConfigsWorkForceComumIII cfgcomsanterior = null;
                ConfigsWorkForceAgenteIV cfgagtsanterior = null;
                ConfigsWorkForceSupervisorIII cfgsupsanterior = null;
                List<ModalidadeRoteiroWorkForce> modrsanteriorx = null;
                List<ModalidadeWorkForce2> modasanteriorx = null;
                List<RoteiroWorkForce> rotesanterior = null;
                List<PadraoAgenteWorkForce> padsanterior = null;
                List<GrupoOdd> goddsanterior = null;
                ConfigsWorkForceUsuario cfgusuasanterior = null;
                // Each task loads one cached set and, only if it exists, copies its stored hash or
                // timestamp into areq. A failing load shows a toast and leaves that set null, so
                // one bad entry does not stop the logon.
                if (cached)
                {
                    Task[] tarefasanteriores = new Task[]
                    {
                            Task.Factory.StartNew(() =>
                            {
                              l = "em cfgcomms ant";
                              try
                              {
                                 cfgcomsanterior = ConfigApp.Load<ConfigsWorkForceComumIII>("cache_cfgcomsanterior_" + hashlogin, null, true);
                                 if (cfgcomsanterior != null)
                                 {
                                  areq.HashConfigsComum = ConfigApp.Load<string>("cache_hashcfgcomsanterior_" + hashlogin, "", true);
                                 }
                              }
                              catch (Exception ex)
                              {
                                 GToast.Show("cfgcomsant:" + ex.Message, true, ToastLength.Short);
                              }
                            }),
                            Task.Factory.StartNew(() =>
                            {
                              l = "em cfgagts ant";
                              try
                              {
                                 cfgagtsanterior = ConfigApp.Load<ConfigsWorkForceAgenteIV>("cache_cfgagtsanterior_" + hashlogin, null, true);
                                 if (cfgagtsanterior != null)
                                 {
                                  areq.HashConfigsAgente = ConfigApp.Load<string>("cache_hashcfgagtsanterior_" + hashlogin, "", true);
                                 }
                              }
                              catch (Exception ex)
                              {
                                 GToast.Show("cfgagtsant:" + ex.Message, true, ToastLength.Short);
                              }
                            }),
                            Task.Factory.StartNew(() =>
                            {
                              l = "em cfgsups ant";
                              try
                              {
                                 cfgsupsanterior = ConfigApp.Load<ConfigsWorkForceSupervisorIII>("cache_cfgsupsanterior_" + hashlogin, null, true);
                                 if (cfgsupsanterior != null)
                                 {
                                  areq.HashConfigsSupervisor = ConfigApp.Load<string>("cache_hashcfgsupsanterior_" + hashlogin, "", true);
                                 }
                              }
                              catch (Exception ex)
                              {
                                 GToast.Show("cfgsupsant:" + ex.Message, true, ToastLength.Short);
                              }
                            }),

                            Task.Factory.StartNew(() =>
                            {
                              l = "em modr ant";
                              try
                              {
                                 modrsanteriorx = ConfigApp.Load<List<ModalidadeRoteiroWorkForce>>("cache_modaranterior_" + hashapp, null, true);
                                 if (modrsanteriorx != null)
                                 {
                                  areq.HashModalidadeRoteiros = ConfigApp.Load<string>("cache_hashmodaranterior_" + hashapp, "", true);
                                 }
                              }
                              catch (Exception ex)
                              {
                                 GToast.Show("modarant:" + ex.Message, true, ToastLength.Short);
                              }
                            }),
                            Task.Factory.StartNew(() =>
                            {
                              l = "em moda ant";
                              try
                              {
                                 modasanteriorx = ConfigApp.Load<List<ModalidadeWorkForce2>>("cache_modaanterior_" + hashapp, null, true);
                                 if (modasanteriorx != null)
                                 {
                                  areq.HashModalidades = ConfigApp.Load<string>("cache_hashmodaanterior_" + hashapp, "", true);
                                 }
                              }
                              catch (Exception ex)
                              {
                                 GToast.Show("modasant:" + ex.Message, true, ToastLength.Short);
                              }
                            }),
                            Task.Factory.StartNew(() =>
                            {
                              l = "em rote ant";
                              try
                              {
                                 rotesanterior = ConfigApp.Load<List<RoteiroWorkForce>>("cache_rotesanterior_" + hashapp, null, true);
                                 if (rotesanterior != null)
                                 {
                                  areq.TStampRoteiros = ConfigApp.Load<string>("cache_tstamprotesanterior_" + hashapp, "", true);
                                 }
                              }
                              catch (Exception ex)
                              {
                                 GToast.Show("rotesant:" + ex.Message, true, ToastLength.Short);
                              }
                            }),
                            Task.Factory.StartNew(() =>
                            {
                              l = "em pads ant";
                              try
                              {
                                 padsanterior = ConfigApp.Load<List<PadraoAgenteWorkForce>>("cache_padsanterior_" + hashapp, null, true);
                                 if (padsanterior != null)
                                 {
                                  areq.TStampPadroesAgente = ConfigApp.Load<string>("cache_tstamppadsanterior_" + hashapp, "", true);
                                 }
                              }
                              catch (Exception ex)
                              {
                                 GToast.Show("padssant:" + ex.Message, true, ToastLength.Short);
                              }
                            }),
                            Task.Factory.StartNew(() =>
                            {
                              l = "em grp odd ant";
                              try
                              {
                                 goddsanterior = ConfigApp.Load<List<GrupoOdd>>("cache_goddsanterior_" + hashapp, null, true);
                                 if (goddsanterior != null)
                                 {
                                  areq.HashGruposOdd = ConfigApp.Load<string>("cache_hashgoddsanterior_" + hashapp, "", true);
                                 }
                              }
                              catch (Exception ex)
                              {
                                 GToast.Show("grpoddsant:" + ex.Message, true, ToastLength.Short);
                              }
                            }),

                            Task.Factory.StartNew(() =>
                            {
                              l = "em cfg usuario";
                              try
                              {
                                 cfgusuasanterior = ConfigApp.Load<ConfigsWorkForceUsuario>("cache_cfgusuasanterior_" + hashlogin, null, true);
                                 if (cfgusuasanterior != null)
                                 {
                                  areq.HashConfigsUsuario = ConfigApp.Load<string>("cache_hashcfgusuasanterior_" + hashlogin, "", true);
                                 }
                              }
                              catch (Exception ex)
                              {
                                 GToast.Show("cfgusuarioant:" + ex.Message, true, ToastLength.Short);
                              }
                            })
                    };
                    // Runs on this thread while the tasks work; the extraction timestamp is sent
                    // only when extractions are already in memory and the timestamp is non-empty.
                    l = "em extracoes";
                    try
                    {
                        if (Extracoes.Count > 0 && TStampExtracoes != "")
                        {
                            areq.TStampExtracoes = TStampExtracoes;
                        }
                    }
                    catch (Exception ex)
                    {
                        GToast.Show("ts extr:" + ex.Message, true, ToastLength.Short);
                    }
                    // Waits for every loader, so all cached hashes are in areq before it is
                    // posted.
                    Task.WaitAll(tarefasanteriores);
                }
                else
                {
                    // Without cache the general agent and supervisor lists are deleted and
                    // ClearCachex(false) runs; no cached sets are loaded, so areq goes out with no
                    // hashes or timestamps. These keys hash the same value as hashapp.
                    ConfigApp.Delete("cache_agentesgeral_" + Utils.GerarMD5Hash(AppVersao));
                    ConfigApp.Delete("cache_supervisoresgeral_" + Utils.GerarMD5Hash(AppVersao));
                    ClearCachex(false);
                }

                l = "Autenticando";
                GToast.Show("Enviando...", true, ToastLength.Short);
                // Posts areq to api/v1/auth/authWorkForceIV under url with the given timeout;
                // network or server errors reach the outer catch.
                var restclient = new RestClient(url, timeoutseg);
                var authrespatual = await restclient.Post<AuthReqWorkForceIV, AuthRespWorkForceIV>(
                "api/v1/auth/authWorkForceIV", areq,
                    false);
                // With restorefactory the reply is discarded here and nothing below runs.
                if (restorefactory == false)
                {
                    l = "Autenticando Pos";
                    InitialAppServiceUrl = url;
                    AppServiceTimeOut = timeoutseg;
                    InitialApiResourceUrl = authrespatual.ApiResourceUrl;

                    // The server and public URLs and the server UTC offset all come from this
                    // reply.
                    InitialServerPublicUrl = authrespatual.PubServerUrl;


                    BelroVan.Pcl.Dto.Utils.ServerUtcOffSetS = authrespatual.UtcOffSetS;

                    l = "em gps";

                    // With GPS off, the user's location rule decides. Nao ignores it. Opcional
                    // appends "Ative o GPS", after a newline if Mensagem was non-empty, so
                    // "Bem-vindo" becomes "Bem-vindo", newline, "Ative o GPS". Obrigatoria aborts
                    // the logon.
                    if (MainActivity.GpsAtivo() == false)
                    {
                        switch (authrespatual.Identidade.ExigenciaLocalizacao)
                        {
                            case BelroVan.Pcl.Dto.Usuario.ENExigenciaLocalizacao.Nao:
                                break;
                            case BelroVan.Pcl.Dto.Usuario.ENExigenciaLocalizacao.Opcional:
                                authrespatual.Mensagem = authrespatual.Mensagem + (authrespatual.Mensagem == "" ? "" : Environment.NewLine) + "Ative o GPS";

                                break;
                            case BelroVan.Pcl.Dto.Usuario.ENExigenciaLocalizacao.Obrigatoria:
                                throw new Exception("Ative o GPS");
                        }
                    }

                    l = "em setappetc";
                    // The session token and saved password are stored before the merge, so they
                    // are already set if a later check throws.
                    SessaoToken = authrespatual.SessaoToken;
                    SaveSenha(areq.Login, areq.Senha2);

                    // For most sets a null reply, or an empty list for modalities, route
                    // modalities and odd groups, means the cached copy is reused. Otherwise the
                    // new copy and its hash are written back to the cache. Routes and agent
                    // patterns are merged instead, and the merged list is always saved.
                    Task.WaitAll(
                        Task.Factory.StartNew(() =>
                        {
                            if (authrespatual.ConfigsComum == null)
                            {
                                authrespatual.ConfigsComum = cfgcomsanterior;
                            }
                            else
                            {
                                ConfigApp.Save("cache_cfgcomsanterior_" + hashlogin, Utils.SerializeToString(authrespatual.ConfigsComum), true);
                                ConfigApp.Save("cache_hashcfgcomsanterior_" + hashlogin, authrespatual.HashConfigsComum, true);
                            }
                        }),
                    Task.Factory.StartNew(() =>
                    {
                        if (authrespatual.ConfigsAgente == null)
                        {
                                authrespatual.ConfigsAgente = cfgagtsanterior;
                            }
                        else
                        {
                            ConfigApp.Save("cache_cfgagtsanterior_" + hashlogin, Utils.SerializeToString(authrespatual.ConfigsAgente), true);
                            ConfigApp.Save("cache_hashcfgagtsanterior_" + hashlogin, authrespatual.HashConfigsAgente, true);
                        }
                    }),
                    Task.Factory.StartNew(() =>
                    {
                        if (authrespatual.ConfigsSupervisor == null)
                        {
                                authrespatual.ConfigsSupervisor = cfgsupsanterior;
                            }
                        else
                        {
                            ConfigApp.Save("cache_cfgsupsanterior_" + hashlogin, Utils.SerializeToString(authrespatual.ConfigsSupervisor), true);
                            ConfigApp.Save("cache_hashcfgsupsanterior_" + hashlogin, authrespatual.HashConfigsSupervisor, true);
                        }
                    }),

                    Task.Factory.StartNew(() =>
                    {
                        if (authrespatual.ModalidadeRoteiros == null || authrespatual.ModalidadeRoteiros.Count == 0)
                        {
                                authrespatual.ModalidadeRoteiros = modrsanteriorx;
                            }
                        else
                        {
                            ConfigApp.Save("cache_modaranterior_" + hashapp, Utils.SerializeToString(authrespatual.ModalidadeRoteiros), true);
                            ConfigApp.Save("cache_hashmodaranterior_" + hashapp, authrespatual.HashModalidadeRoteiros, true);
                        }
                    }),
                    Task.Factory.StartNew(() =>
                    {
                        if (authrespatual.Modalidades == null || authrespatual.Modalidades.Count == 0)
                        {
                                authrespatual.Modalidades = modasanteriorx;
                            }
                        else
                        {
                            ConfigApp.Save("cache_modaanterior_" + hashapp, Utils.SerializeToString(authrespatual.Modalidades), true);
                            ConfigApp.Save("cache_hashmodaanterior_" + hashapp, authrespatual.HashModalidades, true);
                        }
                    }),
                    Task.Factory.StartNew(() =>
                    {
                        // Cached routes whose RoteiroId is missing from the reply are appended.
                        // Example: reply ids {1,2} and cache {2,3} give {1,2,3}, with the reply's
                        // entry kept for id 2.
                        if (authrespatual.Roteiros == null)
                        {
                            authrespatual.Roteiros = new List<RoteiroWorkForce>();
                        }
                        if (rotesanterior != null)
                        {
                            authrespatual.Roteiros.AddRange(
                                rotesanterior.Where(x =>
                                    authrespatual.Roteiros.FirstOrDefault(y => y.RoteiroId == x.RoteiroId) ==
                                                      null).ToList());
                        }
                        ConfigApp.Save("cache_rotesanterior_" + hashapp, Utils.SerializeToString(authrespatual.Roteiros), true);
                        ConfigApp.Save("cache_tstamprotesanterior_" + hashapp, authrespatual.TStampRoteiros, true);
                    }),
                    Task.Factory.StartNew(() =>
                    {
                        // Agent patterns merge the same way by PadraoAgenteId, so a pattern the
                        // reply omits survives from the cache.
                        if (authrespatual.PadroesAgente == null)
                        {
                            authrespatual.PadroesAgente = new List<PadraoAgenteWorkForce>();
                        }
                        if (padsanterior != null)
                        {
                            authrespatual.PadroesAgente.AddRange(
                                padsanterior.Where(x =>
                                    authrespatual.PadroesAgente.FirstOrDefault(y => y.PadraoAgenteId == x.PadraoAgenteId) == null)
                                    .ToList());
                        }
                        ConfigApp.Save("cache_padsanterior_" + hashapp, Utils.SerializeToString(authrespatual.PadroesAgente), true);
                        ConfigApp.Save("cache_tstamppadsanterior_" + hashapp, authrespatual.TStampPadroesAgente, true);
                    }),
                    Task.Factory.StartNew(() =>
                    {
                        if (authrespatual.GruposOdd == null || authrespatual.GruposOdd.Count == 0)
                        {
                                authrespatual.GruposOdd = goddsanterior;
                            }
                        else
                        {
                            ConfigApp.Save("cache_goddsanterior_" + hashapp, Utils.SerializeToString(authrespatual.GruposOdd), true);
                            ConfigApp.Save("cache_hashgoddsanterior_" + hashapp, authrespatual.HashGruposOdd, true);
                        }

                    }),

                    Task.Factory.StartNew(() =>
                    {
                        if (authrespatual.ConfigsUsuario == null)
                        {
                                authrespatual.ConfigsUsuario = cfgusuasanterior;
                            }
                        else
                        {
                            ConfigApp.Save("cache_cfgusuasanterior_" + hashlogin, Utils.SerializeToString(authrespatual.ConfigsUsuario), true);
                            ConfigApp.Save("cache_hashcfgusuasanterior_" + hashlogin, authrespatual.HashConfigsUsuario, true);
                        }
                    })
                    );

                    // After the merge, modalities or route modalities missing from both reply and
                    // cache abort the logon. ModalidadesEvento is never cached, so it must come
                    // from the reply itself.
                    if (authrespatual.Modalidades == null)
                    {
                        throw new Exception("Modalidades Não Setadas");
                    }
                    if (authrespatual.ModalidadeRoteiros == null)
                    {
                        throw new Exception("Modalidades Roteiros Não Setadas");
                    }
                    if (authrespatual.ModalidadesEvento == null)
                    {
                        throw new Exception("Modalidades Eventos Não Setadas");
                    }


                    // The main menu is saved for later launches, and the grid adapter's items are
                    // rebuilt from it.
                    ConfigApp.Save<List<string>>("mainmenu", authrespatual.ConfigsComum.MainMenu, true);
                    MainActivity.gridMainActMainMenuAdp.Itens = Ctx.GetMainMenu(MainActivity, GDispatcher.ENCategoriaMenu.Produto);

                    l = "em set authresp ";
                    // AuthResp is assigned only after the checks above, so HasUsuario stays false
                    // if any of them throws.
                    AuthResp = authrespatual;

                    // The title is saved so Titulo can show it after logout or on the next start.
                    ConfigApp.Save("titulo", authrespatual.Identidade.Titulo, true);
                    MainActivity.Title = Titulo();
                    ModoOperacao = HasSupervisor && HasAgente
                        ? ENModoOperacao.Normal
                        : ENModoOperacao.Normal;
                    GActivity.Secure = authrespatual.Secure;
                    // Agent users need a pattern in the merged list matching their agency's
                    // PadraoAgenteId. Without one, the user is signed out again and the logon
                    // fails with that id in the message. ConfigAgente is then loaded per
                    // UsuarioId, with a new ConfigAgente as the default.
                    if (authrespatual.ConfigsAgente != null)
                    {
                        PadraoAgenteLogado =
                                authrespatual.PadroesAgente.FirstOrDefault(
                                    x => x.PadraoAgenteId == authrespatual.ConfigsAgente.Agencia.PadraoAgenteId);
                        if (PadraoAgenteLogado == null)
                        {
                            LogOutx();
                            throw new Exception("Pad Agt " + authrespatual.ConfigsAgente.Agencia.PadraoAgenteId.ToString() + " Não Existe");
                        }
                        ConfigAgente = ConfigApp.Load<ConfigAgente>("configagente_" + authrespatual.Identidade.UsuarioId.ToString(), new ConfigAgente(), true);

                    }
                    // The event modalities are kept on the context, and the agency and supervisor
                    // listeners are called with 0.
                    ModalidadesEvento = authrespatual.ModalidadesEvento;
                    if (AgenciasChanged != null)
                    {
                        AgenciasChanged(this, 0);
                    }
                    if (SupervisoresChanged != null)
                    {
                        SupervisoresChanged(this, 0);
                    }
                    if (LogOnOutFinishedx != null)
            		LogOnOutFinishedx(this, new EventArgs());
                    // The menu is rebuilt again once AuthResp is set and listeners have run, and
                    // the adapter is notified so the grid redraws.
                    MainActivity.gridMainActMainMenuAdp.Itens = Ctx.GetMainMenu(MainActivity, GDispatcher.ENCategoriaMenu.Produto);
                    MainActivity.gridMainActMainMenuAdp.NotifyDataSetChanged();


                    l = "end ";
                }
            }
            catch (Exception ex)
            {
                // Every failure, including the GPS and missing-set checks, surfaces as this
                // wrapper, with the original kept as the inner exception.
                throw new Exception("Erro na Autenticação\n"+ex.Message, ex);
            }
        }

        /// <summary>
        /// Dereferences AuthResp and its ConfigsComum directly, so it needs a completed non-restore
        /// xLogOn. It clears inLogon, refreshes the timestamps, processes the featured events and
        /// the extractions from the reply, starts GPS if required, then logs the success with the
        /// device id.
        /// </summary>
        public void AfterLogOn()
        {
            inLogon = false;
            RefresTimeStampsPosLoginx();

            // The featured events from the reply are passed in, with the modality cache validity
            // taken from ConfigsComum.
            TratarEventosDownloadedFromApi(1, BelroVan.Pcl.Dto.Mercado.ENCobertura.Todas, 0, "", AuthResp.ConfigsComum.ValidadeCacheModalidades, 0, AuthResp.EventosEmDestaque, false, false, true, true);

            TratarExtracoesDownloadedFromApi(AuthResp.Extracoes, true);

            // GPS is switched on for both Opcional and Obrigatoria location rules.
            if (AuthResp.Identidade.ExigenciaLocalizacao != BelroVan.Pcl.Dto.Usuario.ENExigenciaLocalizacao.Nao)
            {
                MainActivity.AtivarGps();
            }

            SetStatusApostaLiberados();
            MainActivity.SendNotificacaoTag();
            Logger.Enviarx("LOGON COM SUCESSO Did:" + Utils.GetDispositivoId(true), "");
        }

        /// <summary>
        /// The LOGOUT log entry is sent only when a session token exists, so repeated calls log
        /// once. Clearing, turning GPS off and raising LogOnOutFinishedx happen even when nobody is
        /// signed in.
        /// </summary>
        public void LogOutx()
        {
            if (SessaoToken != "")
            {
                Logger.Enviarx("LOGOUT", "");
            }
            SessaoToken = "";
            AuthResp = null;
            
            MainActivity.InativarGps();
            if (LogOnOutFinishedx != null)
            {
                LogOnOutFinishedx(this,new EventArgs());
            }
        }

        /// <summary>
        /// Shows the signed-in user's title; otherwise the title saved at the last logon, or "Banca
        /// Exemplo" if none was saved.
        /// </summary>
        public string Titulo()
        {
            if (HasUsuario)
            {
                return AuthResp.Identidade.Titulo;
            }
            else
            {
                return ConfigApp.Load<string>("titulo", "Banca Exemplo", true);
            }
        }
    }
}
