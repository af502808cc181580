/*
 * Holds the session side of the shared context: which bet types' prize status the user may see,
 * whether the login has an agent or supervisor profile, the session token, the printer choice, and
 * the last printed document per login so it can be reprinted. A periodic timer method runs
 * background work. Each task has its own last-run timestamp, and the timer uses those timestamps
 * to stagger downloads, pings and local refreshes. Agency and supervisor lists are cached in
 * config under keys tied to a hash of the app version. Each supervisor keeps its own list of
 * recently used ids. Agencies are pulled from the API page by page, with each call passing the
 * next offset to the following one. Most members read AuthResp, so they assume a login has filled
 * it in.
 */
using System;
using static BelroVan.Pcl.Dto.Mercado;
using System.Collections.Generic;
using System.Threading.Tasks;
using Android.Widget;
using Android.App;
using BelroVan.Pcl.Dto;
using System.Net.NetworkInformation;
using System.Linq;
using static BelroVan.Pcl.Dto.TipoAposta;
using Android.Runtime;
using System.Xml.Serialization;
using System.Threading;
using Android.App.Job;
using Android.Content;
using Android.OS;
using Android.Content.PM;
using Android.Webkit;
using AndroidX.Work;

namespace com.obvovio.droid.agent {
	public partial class Contexto {

		#region StatusApostasPremiadasLiberados
		/// <summary>
		/// Rebuilds the list from scratch on each call, so clearing first drops bet types whose
		/// permission was revoked since the last call. Each permission code adds exactly one bet
		/// type, and the order of the checks fixes the order of the list.
		/// </summary>
		private void SetStatusApostaLiberados() {
			this.StatusApostasPremiadasLiberados.Clear();
			if (this.PermissaoLiberada("VERSTATUSPREMIADAAE_WF"))
				this.StatusApostasPremiadasLiberados.Add(ENTipo.AE);
			if (this.PermissaoLiberada("VERSTATUSPREMIADAS6_WF"))
				this.StatusApostasPremiadasLiberados.Add(ENTipo.S6);
			if (this.PermissaoLiberada("VERSTATUSPREMIADAS5_WF"))
				this.StatusApostasPremiadasLiberados.Add(ENTipo.S5);
			if (this.PermissaoLiberada("VERSTATUSPREMIADAJB_WF"))
				this.StatusApostasPremiadasLiberados.Add(ENTipo.JB);
			if (this.PermissaoLiberada("VERSTATUSPREMIADAAV_WF"))
				this.StatusApostasPremiadasLiberados.Add(ENTipo.AV);
			if (this.PermissaoLiberada("VERSTATUSPREMIADAVC_WF"))
				this.StatusApostasPremiadasLiberados.Add(ENTipo.VC);
			if (this.PermissaoLiberada("VERSTATUSPREMIADARF_WF"))
				this.StatusApostasPremiadasLiberados.Add(ENTipo.RF);
			if (this.PermissaoLiberada("VERSTATUSPREMIADABO_WF"))
				this.StatusApostasPremiadasLiberados.Add(ENTipo.BO);
			if (this.PermissaoLiberada("VERSTATUSPREMIADABD_WF"))
				this.StatusApostasPremiadasLiberados.Add(ENTipo.BD);
			if (this.PermissaoLiberada("VERSTATUSPREMIADABI_WF"))
				this.StatusApostasPremiadasLiberados.Add(ENTipo.BI);
			if (this.PermissaoLiberada("VERSTATUSPREMIADAKE_WF"))
				this.StatusApostasPremiadasLiberados.Add(ENTipo.KE);
			if (this.PermissaoLiberada("VERSTATUSPREMIADAQS_WF"))
				this.StatusApostasPremiadasLiberados.Add(ENTipo.QS);
			if (this.PermissaoLiberada("VERSTATUSPREMIADASS_WF"))
				this.StatusApostasPremiadasLiberados.Add(ENTipo.SS);
			if (this.PermissaoLiberada("VERSTATUSPREMIADATC_WF"))
				this.StatusApostasPremiadasLiberados.Add(ENTipo.TC);
		}
		#endregion

		#region Cadastro
		/// <summary>
		/// True only when a user is logged in and the auth response carries agent settings with a
		/// non-null agent. TimerElapsed uses this to gate the API downloads and the ping.
		/// </summary>
		public bool HasAgente {
			get {
				return this.HasUsuario &&
					this.AuthResp.ConfigsAgente != null &&
					this.AuthResp.ConfigsAgente.Agente != null;
			}
		}

		/// <summary>
		/// Same test for the supervisor profile; the recent-agency and recent-supervisor helpers
		/// return early or empty when it is false.
		/// </summary>
		public bool HasSupervisor {
			get {
				return this.HasUsuario &&
					this.AuthResp.ConfigsSupervisor != null &&
					this.AuthResp.ConfigsSupervisor.Supervisor != null;
			}
		}

        /// <summary>
        /// Turns the supervisor's route links into full route objects looked up by id in
        /// AuthResp.Roteiros. Ids with no match are skipped silently, so the result can be shorter
        /// than sup.Roteiros. A null supervisor or route list gives an empty list.
        /// </summary>
        public List<RoteiroWorkForce> RoteirosDoSupervisor(SupervisorBaseWorkForce sup) {
            List<RoteiroWorkForce> lt = new List<RoteiroWorkForce>();
            if (sup == null || sup.Roteiros == null)
                return lt;
            foreach (SupervisorRoteiroWorkForce sr in sup.Roteiros) {
                var r = AuthResp.Roteiros.FirstOrDefault(x => x.RoteiroId == sr.RId);
                if (r != null)
                    lt.Add(r);
            }
            return lt;
        }

		/// <summary>
		/// The getter returns only the in-memory field, while the setter also persists the token to
		/// config under "SessaoToken".
		/// </summary>
		public string SessaoToken {
			get {
				return pSessaoToken;
			}
			set {
				pSessaoToken = value;
				this.ConfigApp.Save("SessaoToken", value);
			}
		}
		
		/// <summary>
		/// The getter reads the "impae" file from the personal folder and passes the "Impressora"
		/// config value as the default. The setter writes the file first and then notifies
		/// ImpressoraChanged listeners.
		/// </summary>
		public string Impressora {
			get {
				return Utils.LoadArq("impae", this.ConfigApp.Load("Impressora", ""), System.Environment.SpecialFolder.Personal);
			}
			set {
				Utils.SaveArq("impae", value, System.Environment.SpecialFolder.Personal);
				ImpressoraChanged?.Invoke(ImpressoraChanged, new EventArgs());
			}
		}

		public delegate void ImpressoraChangedEventHandler(object sender, EventArgs e);
		public event ImpressoraChangedEventHandler ImpressoraChanged;

		/// <summary>
		/// The key carries an MD5 of the login id, so each login on the device keeps its own
		/// last-document type and time. The time is stamped with the moment of saving.
		/// </summary>
		public void SaveTpUltDoc(string tp) {
			Ctx.ConfigApp.Save("tpultdoc_" + Utils.GerarMD5Hash(AuthResp.Identidade.LoginId), tp);
			Ctx.ConfigApp.Save("hrultdoc_" + Utils.GerarMD5Hash(AuthResp.Identidade.LoginId), DateTime.Now);
		}

		/// <summary>
		/// Returns an empty string when nothing was saved for this login, which
		/// ReimpressaoUltimoDocumento treats as having no document to reprint.
		/// </summary>
		public string LoadTpUltDoc() {
			return Ctx.ConfigApp.Load("tpultdoc_" + Utils.GerarMD5Hash(AuthResp.Identidade.LoginId), "");
		}

		/// <summary>
		/// Falls back to 1701-01-01 when no time was saved, so any real print time compares later
		/// than the default.
		/// </summary>
		public DateTime LoadHrUltDoc() {
			return Ctx.ConfigApp.Load("hrultdoc_" + Utils.GerarMD5Hash(AuthResp.Identidade.LoginId), new DateTime(1701, 1, 1));
		}

		/// <summary>
		/// Sends the reprint to the screen or module that issued the document type, matched
		/// case-insensitively; for example, a saved "S6" becomes "s6" and goes to EmitirSuper6Act.
		/// Every failure, including no saved type or an unknown one, ends in an error dialog on act
		/// rather than propagating to the caller.
		/// </summary>
		public void ReimpressaoUltimoDocumento(GActivity act) {
			try {
				var tp = LoadTpUltDoc();
				// Thrown on purpose so the catch below shows this message in the error dialog.
				if (tp == "")
					throw new Exception("Não Existe Documento Disponível P/Reimpressão");

				switch (tp.ToLower()) {
					case "ae":
						EmitirRalroZaAct.SolicitarReimpressao(act);
						break;
					case "s6":
						EmitirSuper6Act.SolicitarReimpressao(act);
						break;
					case "s5":
						EmitirSuper5Act.SolicitarReimpressao(act);
						break;
					case "jb":
						EmitirZooAct.SolicitarReimpressao(act);
						break;
					case "rf":
						EmitirRifaAct.SolicitarReimpressao(act);
						break;
					case "bo":
						EmitirBolaoAct.SolicitarReimpressao(act);
						break;
					case "bd":
						EmitirBolaoDezenaAct.SolicitarReimpressao(act);
						break;
					case "ke":
						EmitirKenoAct.SolicitarReimpressao(act);
						break;
					case "qs":
						EmitirQuinaSorteAct.SolicitarReimpressao(act);
						break;
					case "ss":
						EmitirSenaSorteAct.SolicitarReimpressao(act);
						break;
					case "tc":
						EmitirTimeCertoAct.SolicitarReimpressao(act);
						break;
					case "bn":
						EmitirBolaoDraleroAct.SolicitarReimpressao(act);
						break;
					case "rd":
						EmitirRifaDezenaAct.SolicitarReimpressao(act);
						break;
					case "lt":
						EmitirLotinhaAct.SolicitarReimpressao(act);
						break;
                    case "rc":
                        EmitirRifaCentenaAct.SolicitarReimpressao(act);
                        break;
                    case "rg":
                        EmitirRifaGrupoAct.SolicitarReimpressao(act);
                        break;
                    case "rm":
                        EmitirRifaMilharAct.SolicitarReimpressao(act);
                        break;
                    case "sr":
                        EmitirSuperRifaAct.SolicitarReimpressao(act);
                        break;
                    case "ld":
                        EmitirLotinhaZenvivikAct.SolicitarReimpressao(act);
                        break;
					case "bi":
						EmitirBingoAct.SolicitarReimpressao(act);
						break;
					case "sm":
						EmitirSuperManiaAct.SolicitarReimpressao(act);
						break;
					// From here on the types are account and cash documents rather than bets, and
					// several of their reprint calls take no activity.
					case "prestacaocontas":
						CriarPrestacaoContasAct.SolicitarReimpressao();
						break;
					case "suprimento":
						Suprimento.SolicitarReimpressao();
						break;
					case "retirada":
						Retirada.SolicitarReimpressao();
						break;
					case "transferencia":
						Transferencia.SolicitarReimpressao();
						break;
					case "depositocliente":
						DepositoCliente.SolicitarReimpressao(act);
						break;
					case "saquecliente":
						SaqueCliente.SolicitarReimpressao(act);
						break;
					case "acordoagencia":
						AcordoAgencia.SolicitarReimpressao(act);
						break;
					case "borderosupervisor":
						CriarBorderoSupervisorsAct.SolicitarReimpressao();
						break;
					case "apanha":
						PrestacaoContas.SolicitarReimpressao();
						break;
					// The raw saved value goes into the message so an unexpected type can be seen
					// in the dialog.
					default:
						throw new Exception("Tp Ult Doc Desc:" + tp);
				}
			} catch (Exception ex) {
				GDialog.ShowErrorx(act, ex, "", "Erro Reimpressão", false);
			}
		}

		/// <summary>
		/// Sets the download, ping and routine timestamps to now, so after login each periodic task
		/// waits a full interval instead of firing on the first tick.
		/// </summary>
		void RefresTimeStampsPosLoginx() {
			lastdownloadext = System.DateTime.Now;
			lastdownloadevt = System.DateTime.Now;
			lastsendping = System.DateTime.Now;
			last5em5min = System.DateTime.Now;
			last30em30min = System.DateTime.Now;
			last60em60min = System.DateTime.Now;
		}

		/// <summary>
		/// Does nothing while a logon is running. Each task fires when the minutes elapsed since
		/// its timestamp reach its threshold. The timestamp is reset before the work runs, so a
		/// failing task waits a full interval rather than retrying every tick. For example, with
		/// lastdownloadext at 10:00 and a frequency of 15, the download first runs on the first
		/// tick at or after 10:15. The variable what names the current step for the error toast.
		/// </summary>
		public void TimerElapsed() {
			if (this.inLogon)
				return;
				
			if (Utils.ISDebugEstacao())
				GToast.Show("Timer Elapsed " + System.DateTime.Now.ToString("HH:mm:ss"));

			var what = "";
			try {
				// On the first background tick the current time is recorded. After 10 minutes in
				// the background the real-time client is disconnected and the count restarts.
				// Coming back to the foreground after any recorded background time reconnects it
				// and resets the marker to MinValue, which means "not in background".
				if (Utils.isApplicationInTheBackground()) {
					if (this.lastdetectedinbackground == DateTime.MinValue)
						this.lastdetectedinbackground = System.DateTime.Now;
					if (System.DateTime.Now.Subtract(this.lastdetectedinbackground).TotalMinutes >= 10) {
						this.lastdetectedinbackground = System.DateTime.Now;
						RealTClient.ResolveDesconectar();
					}
				} else if (this.lastdetectedinbackground > DateTime.MinValue) {
					this.lastdetectedinbackground = DateTime.MinValue;
					RealTClient.ResolveConectar();
				}
				
				// Every task below requires a logged-in user with an identity in the auth
				// response.
				if (this.HasUsuario && this.AuthResp != null && this.AuthResp.Identidade != null) {
					what = "refreshextlocal";
					if (System.DateTime.Now.Subtract(lastrefreshextlocal).TotalMinutes >= 5) {
						lastrefreshextlocal = System.DateTime.Now;
						RefreshLocalExtracoes();
					}

					// The raffle, dezena pool and pool refreshes run only while their screen is
					// open (Currentx non-null), staggered at 6, 7 and 8 minutes. Their timestamps
					// move only when they run, so opening a screen after a long gap triggers a
					// refresh on the next tick.
					if (System.DateTime.Now.Subtract(lastrefreshrifalocal).TotalMinutes >= 6 && EmitirRifaAct.Currentx != null) {
						lastrefreshrifalocal = System.DateTime.Now;
						DeletarRifasVencidas();
						EmitirRifaAct.Currentx.RefreshRifas();
					}

					if (System.DateTime.Now.Subtract(lastrefresbolaodezenalocal).TotalMinutes >= 7 && EmitirBolaoDezenaAct.Currentx != null) {
						lastrefresbolaodezenalocal = System.DateTime.Now;
						DeletarBolaoDezenasVencidas();
						EmitirBolaoDezenaAct.Currentx.RefreshBolaoDezenas();
					}

					if (System.DateTime.Now.Subtract(lastrefreshbolaolocal).TotalMinutes >= 8 && EmitirBolaoAct.Currentx != null) {
						lastrefreshbolaolocal = System.DateTime.Now;
						DeletarBoloesVencidos();
						EmitirBolaoAct.Currentx.RefreshBoloes();
					}

					what = "down extr";
					// These thresholds come from the server's common settings and are compared as
					// minutes.
					if (this.HasAgente && System.DateTime.Now.Subtract(lastdownloadext).TotalMinutes >= this.AuthResp.ConfigsComum.FrequenciaDownloadExtracoesFromApi) {
						lastdownloadext = System.DateTime.Now;
						DownLoadExtracoesFromApi(false, false, false, true);
					}

					what = "down evt";
					if (this.HasAgente && System.DateTime.Now.Subtract(lastdownloadevt).TotalMinutes >= this.AuthResp.ConfigsComum.FrequenciaDownloadEventosFromApi) {
						lastdownloadevt = System.DateTime.Now;
						DownLoadEventosFromApi(1, ENCobertura.Todas, 0, "", this.AuthResp.ConfigsComum.ValidadeCacheModalidades, 0, false, false, false, true);
					}

					what = "ping";
					if (this.HasAgente && System.DateTime.Now.Subtract(lastsendping).TotalMinutes >= this.AuthResp.ConfigsComum.FrequenciaPing) {
						lastsendping = System.DateTime.Now;
						PublicarPingx();
					}

					// The remaining routines use fixed intervals and do not depend on HasAgente.
					what = "rots 5 em 5";
					if (System.DateTime.Now.Subtract(last5em5min).TotalMinutes >= 5) {
						last5em5min = System.DateTime.Now;
						AvaliarCancelamentoAssinaturaCanalRifa(false);
						AvaliarCancelamentoAssinaturaCanalBolao(false);
					}

					what = "rots 30 em 30";
					if (System.DateTime.Now.Subtract(last30em30min).TotalMinutes >= 30) {
						last30em30min = System.DateTime.Now;
						MainActivity.viewPagerMainActDestaquesMenuAdp.LoadItens();
					}

					what = "rots 60 em 60";
					if (System.DateTime.Now.Subtract(last60em60min).TotalMinutes >= 60) {
						last60em60min = System.DateTime.Now;
						DownloadModalidadeEvento();
					}
				}
			} catch (Exception ex) {
				GToast.Show(ex, "Timer Ctx:" + what, false, true);
			}
		}

		/// <summary>
		/// Runs only outside logon. When the bingo screen is open, it makes the draws adapter
		/// rebind its rows each tick so time-dependent values are redrawn. Errors are shown as a
		/// toast.
		/// </summary>
		public void TimerElapsed10() {
			if (this.inLogon)
				return;

			try {
				if (EmitirBingoAct.Currentx != null)
					EmitirBingoAct.Currentx.ExtracoesAdp.NotifyDataSetChanged();
			} catch (Exception ex) {
				GToast.Show(ex, "Timer 10 Ctx:", false, true);
			}
		}
		#endregion

		#region Agencias		
		/// <summary>
		/// Collects every cached agency whose RoteiroId matches one of the supervisor's routes.
		/// Unlike RoteirosDoSupervisor, there is no null check, so the caller must pass a
		/// supervisor that has a route list. A route listed twice adds its agencies twice.
		/// </summary>
		public List<AgenciaBaseWorkForceII> xAgenciasDoSupervisor(SupervisorBaseWorkForce sup) {
			List<AgenciaBaseWorkForceII> routes = new List<AgenciaBaseWorkForceII>();
			foreach (SupervisorRoteiroWorkForce sr in sup.Roteiros) {
				foreach (AgenciaBaseWorkForceII f in this.xAgenciasGeral.Where(x => x.RoteiroId == sr.RId).ToList()) {
					routes.Add(f);
				}
			}
			return routes;
		}

		/// <summary>
		/// The key includes an MD5 of AppVersao, so after a version change the previous cache is
		/// not read and the list starts empty. Listeners get the loaded count. On error the dialog
		/// is shown and the field keeps its old value.
		/// </summary>
		void LoadAgenciasLocal() {
			try {
				this.xAgenciasGeral = this.ConfigApp.Load("Agenciasgeral_" + Utils.GerarMD5Hash(AppVersao), new List<AgenciaBaseWorkForceII>());

				AgenciasChanged?.Invoke(this, this.xAgenciasGeral.Count);
			} catch (Exception ex) {
				GDialog.ShowErrorx(ex, "LoadAgencia", "", false);
			}
		}

		void SaveAgenciasLocal() {
			try {
				this.ConfigApp.Save("Agenciasgeral_" + Utils.GerarMD5Hash(AppVersao), xAgenciasGeral);
			} catch (Exception ex) {
				GDialog.ShowErrorx(ex, "SaveAgencia", "", false);
			}
		}

		/// <summary>
		/// Marks the last agency sync. The 2000-01-01 default makes the first incremental import
		/// request the same range as a full one.
		/// </summary>
		public DateTime AgenciasTStamp {
			get {
				return this.ConfigApp.Load("Agenciasgeralts_" + Utils.GerarMD5Hash(AppVersao), new DateTime(2000, 1, 1));
			}
			set {
				this.ConfigApp.Save("Agenciasgeralts_" + Utils.GerarMD5Hash(AppVersao), value);
			}
		}

		public delegate void AgenciasChangedEventHandler(object sender, int qt);
		public event AgenciasChangedEventHandler AgenciasChanged;

		/// <summary>
		/// Keeps a most-recent-first id list per supervisor. An id of 0, or one already at the
		/// front, is ignored. An existing id is moved to the front. Once the list reaches 10
		/// entries, index 9 is dropped, so at most 9 are kept; for example, 9 ids plus a new one
		/// gives 10, then drops back to 9. Errors are swallowed.
		/// </summary>
		public void xAddAgenciaRecente(int agid) {
			try {
				if (!this.HasSupervisor)
					return;
				var supId = AuthResp.ConfigsSupervisor.Supervisor.SupervisorId;
				var lt = this.ConfigApp.Load("agerec_" + supId.ToString(), new List<int>());
				if (agid == 0 || (lt.Count > 0 && lt[0] == agid))
					return;
				if (lt.Contains(agid))
					lt.Remove(agid);
				lt.Insert(0, agid);
				if (lt.Count >= 10)
					lt.RemoveAt(9);
				this.ConfigApp.Save("agerec_" + supId.ToString(), Utils.SerializeToString(lt));
			} catch (Exception ex) {
				Utils.Nada(ex);
			}
		}

		/// <summary>
		/// Maps the saved ids to cached agencies in recent-first order. Ids missing from the
		/// current cache, for example after a version change emptied it, are left out.
		/// </summary>
		public List<AgenciaBaseWorkForceII> xAgenciasRecentes() {
			List<AgenciaBaseWorkForceII> lt = new List<AgenciaBaseWorkForceII>();
			if (!this.HasSupervisor)
				return lt;
			var supId = AuthResp.ConfigsSupervisor.Supervisor.SupervisorId;
			try {
				var ltg = this.ConfigApp.Load("agerec_" + supId.ToString(), new List<int>());
				foreach (int agid in ltg) {
					var ag = xAgenciasGeral.FirstOrDefault(x => x.AgenciaId == agid);
					if (ag != null)
						lt.Add(ag);
				}
			} catch (Exception ex) {
				Utils.Nada(ex);
			}
			return lt;
		}

		/// <summary>
		/// Queues the import on the thread pool and returns right away, so the caller cannot await
		/// the import itself. Completion is reported through the toast and the AgenciasChanged
		/// event. The imported counter is reset before each run.
		/// </summary>
		public async Task LoadAgenciasApiz(bool full) {
			ThreadPool.QueueUserWorkItem(async x => {//evita T bloqueio de TThread
				this.qtagimp = 0;
				try {
					await this.ImportarAgenciasFromApiNUIz(0, 0, full);
				} catch (Exception ex) {
					GToast.Show(ex, "RefreshAgencia", true, true);
				}
			});
		}

		/// <summary>
		/// Each call increments fase and requests one page from offsetagt. The timestamp sent is
		/// 2000-01-01 for a full import, or the stored one otherwise. The page is merged, and the
		/// method recurses with ProximoOffSet until the server returns -1. Only the final page
		/// saves the cache and timestamp, so an import that fails midway leaves the stored
		/// timestamp unchanged and the next run asks for the same range again.
		/// </summary>
		async Task ImportarAgenciasFromApiNUIz(int offsetagt, int fase, bool full) {
			try {
				fase += 1;
				MainActivity.RunOnUiThread(() => {
					GToast.Show("Buscando Agências " + fase.ToString());
				});

				try {
					AgenciaBaseWorkForceReqII tbagt = new AgenciaBaseWorkForceReqII();
					tbagt.TStamp = full ? new DateTime(2000, 1, 1) : this.AgenciasTStamp;
					tbagt.OffSet = offsetagt;

					AgenciasBaseWorkForceII ags = await Ctx.RestClient.Post<AgenciaBaseWorkForceReqII, AgenciasBaseWorkForceII>("api/v1/root/Agencia/BaseWorkForceii", tbagt, true, null, RestClient.ENCompress.Default);

					// A full import clears the cache only on the first page, so later pages add to
					// what earlier pages loaded.
					if (full && fase == 1)
						this.xAgenciasGeral.Clear();
					this.qtagimp += ags.Agencias.Count;

					// Removes any cached agency whose id appears in this page before appending the
					// page, so a changed agency replaces its old copy instead of being duplicated.
					xAgenciasGeral.RemoveAll(x => ags.Agencias.FirstOrDefault(y=> y.AgenciaId == x.AgenciaId) != null);
					xAgenciasGeral.AddRange(ags.Agencias);

					if (ags.ProximoOffSet != -1) {
						await this.ImportarAgenciasFromApiNUIz(ags.ProximoOffSet, fase, full);
						return;
					}

					// The cache is written before the server's timestamp is stored, so the next
					// incremental request starts from the point this list reflects.
					this.SaveAgenciasLocal();
					this.AgenciasTStamp = ags.TStamp;

					// The import runs on a pool thread, so the toast and the event are raised on
					// the UI thread.
					MainActivity.RunOnUiThread(() => {
						GToast.Show("Agências Atualizados: " + this.qtagimp.ToString());
						AgenciasChanged?.Invoke(this, this.qtagimp);
					});
				} catch (Exception ex2) {
					GToast.Show(ex2, "Imp Ui2", true, true);
				}
			} catch (Exception ex) {
				GToast.Show(ex, "Imp Ui3", true, true);
			}
		}
		#endregion

		#region Supervisor
		/// <summary>
		/// Only supervisors with the Supervisao profile have related supervisors. Their ids are
		/// resolved against the cached list, and any id not found is skipped.
		/// </summary>
		public List<SupervisorBaseWorkForce> xSupervisoresRelacionados() {
			List<SupervisorBaseWorkForce> routes = new List<SupervisorBaseWorkForce>();
			if (!this.HasSupervisor || this.AuthResp.ConfigsSupervisor.Supervisor.Perfil != BelroVan.Pcl.Dto.Supervisor.ENPerfil.Supervisao)
				return routes;
			foreach (SupervisorSupervisorWorkForce sr in this.AuthResp.ConfigsSupervisor.Supervisor.SupervisoresSupervisores) {
				var sp = this.xSupervisoresGeral.FirstOrDefault(x => x.SupervisorId == sr.SrId);
				if (sp != null)
					routes.Add(sp);
			}
			return routes;
		}

		/// <summary>
		/// Same caching pattern as the agencies: the key is tied to the app version hash, and
		/// listeners receive the loaded count.
		/// </summary>
		void LoadSupervisoresLocal() {
			try {
				this.xSupervisoresGeral = this.ConfigApp.Load("supervisoresgeral_" + Utils.GerarMD5Hash(AppVersao), new List<SupervisorBaseWorkForce>());

				SupervisoresChanged?.Invoke(this, this.xSupervisoresGeral.Count);
			} catch (Exception ex) {
				GDialog.ShowErrorx(ex, "LoadSup", "", false);
			}
		}

		void SaveSupervisoresLocal() {
			try {
				this.ConfigApp.Save("supervisoresgeral_" + Utils.GerarMD5Hash(AppVersao), xSupervisoresGeral);
			} catch (Exception ex) {
				GDialog.ShowErrorx(ex, "SaveSup", "", false);
			}
		}

		public DateTime SupervisoresTStamp {
			get {
				return this.ConfigApp.Load("supervisoresgeralts_" + Utils.GerarMD5Hash(AppVersao), new DateTime(2000, 1, 1));
			}
			set {
				this.ConfigApp.Save("supervisoresgeralts_" + Utils.GerarMD5Hash(AppVersao), value);
			}
		}

		public delegate void SupervisoresChangedEventHandler(object sender, int qt);
		public event SupervisoresChangedEventHandler SupervisoresChanged;

		/// <summary>
		/// Same recent-list rules as xAddAgenciaRecente, kept under a separate "suprec_" key per
		/// supervisor.
		/// </summary>
		public void xAddSupervisorRecente(int agid) {
			try {
				if (!this.HasSupervisor)
					return;
				var supId = AuthResp.ConfigsSupervisor.Supervisor.SupervisorId;
				var lt = this.ConfigApp.Load("suprec_" + supId.ToString(), new List<int>());
				if (agid == 0 || (lt.Count > 0 && lt[0] == agid))
					return;
				if (lt.Contains(agid))
					lt.Remove(agid);
				lt.Insert(0, agid);
				if (lt.Count >= 10)
					lt.RemoveAt(9);
				this.ConfigApp.Save("suprec_" + supId.ToString(), Utils.SerializeToString(lt));
			} catch (Exception ex) {
				Utils.Nada(ex);
			}
		}

		public List<SupervisorBaseWorkForce> xSupervisoresRecentes() {
			List<SupervisorBaseWorkForce> lt = new List<SupervisorBaseWorkForce>();
			if (!this.HasSupervisor)
				return lt;
			var supId = AuthResp.ConfigsSupervisor.Supervisor.SupervisorId;
			try {
				var ltg = this.ConfigApp.Load("suprec_" + supId.ToString(), new List<int>());
				foreach (int agid in ltg) {
					var ag = xSupervisoresGeral.FirstOrDefault(x => x.SupervisorId == agid);
					if (ag != null)
						lt.Add(ag);
				}
			} catch (Exception ex) {
				Utils.Nada(ex);
			}
			return lt;
		}

		/// <summary>
		/// Like LoadAgenciasApiz: it resets the supervisor counter and queues the import on the
		/// thread pool, returning before the import finishes.
		/// </summary>
		public async Task LoadSupervisoresApi(bool full) {
			ThreadPool.QueueUserWorkItem(async x => {//evita T bloqueio de TThread
				this.qtsupimp = 0;
				try {
					await this.ImportarSupervisoresFromApiNUI(0, 0, full);
				} catch (Exception ex) {
					GToast.Show(ex, "RefreshEvt", true, true);
				}
			});
		}
		#endregion
    }
}
