/*
 * Holds the app-wide state that screens reach through the static Contexto.Ctx: the main and top
 * activities, settings stored through ConfigApp, the REST and real-time clients, loggers, the
 * login response and the cached lists of draws, raffles, pools and events. The constructor must
 * run first, because it assigns the static references that the static properties and every later
 * call depend on. It then builds the services in a fixed order, labelling each stage so a startup
 * failure says where it stopped, and starts two timers last. Settings properties fall back to
 * defaults when nothing is saved, and the password check compares a stored hash rather than the
 * password.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using BelroVan.Pcl.Dto;
using Android.Content;
using Android.Locations;
using System.Collections.Concurrent;

namespace com.obvovio.droid.agent
{
    public partial class Contexto
    {
        public static string AppVersao;


        /// <summary>
        /// Set to the main activity at startup; it is a separate static from MainActivity, so it
        /// can later point to another screen.
        /// </summary>
        public static GActivity TopActivity;

        /// <summary>
        /// Reassigned by each constructor call, so it always refers to the most recently built
        /// instance.
        /// </summary>
        public static Contexto Ctx;
        public static MainActivity MainActivity;

        public GCache Cache;

        public Contexto (MainActivity act)
		{
            string step = "";
            try
            {
                // The statics are assigned before anything else, because setting the title and
                // reading AppNome or AppId go through MainActivity and would fail while it is
                // null.
                Ctx = this;
                MainActivity = act;
                TopActivity = act;
                Cache = new GCache();
                step = "Set Config";
                // Created before the services, because the URL, timeout and password members all
                // read and write through ConfigApp.
                ConfigApp = new ConfigApp();
              
                step = "Set Título";
				MainActivity.Title = Titulo();
                step = "Set Logger";
				Logger = new Logger();
                step = "Set Logger Aposta";
				LoggerAposta = new LoggerAposta();
                step = "Set Rest Client";
				RestClient = new RestClientAppServer();
                step = "Set Real Time Client";
				RealTClient = new RealTClient();
                step = "Load Agentes";
                LoadAgenciasLocal();
                step = "Load Supervisores";
                LoadSupervisoresLocal();
                step = "Set Timer";
                // The timers start only after the config, clients and local agency and supervisor
                // lists above are in place.
                Timer = new GTimer("Timer Contexto", new Action(() => { TimerElapsed(); }), 0);
                Timer.xStart(60, true);
                Timer10 = new GTimer("Timer Contexto", new Action(() => { TimerElapsed10(); }), 0);
                Timer10.xStart(10, false);
            }
            catch (Exception ex)
            {
                // Keeps the original exception as the inner exception and puts the last stage
                // reached in the message, for example "Erro Start Contexto Set Rest Client" when
                // building RestClientAppServer throws.
                throw new Exception("Erro Start Contexto " + step + Environment.NewLine + ex.Message, ex);
            }
		}
        /// <summary>
        /// Logs out, closes the main activity and kills the process. Any exception is swallowed, so
        /// if LogOutx throws, Finish and Kill are skipped and the app keeps running.
        /// </summary>
        public void Finalizar()
        {
            try
            {
                LogOutx();
                MainActivity.Finish();
                System.Diagnostics.Process.GetCurrentProcess().Kill();
            }
            catch (Exception ex)
            {
                Utils.Nada(ex);
            }
        }


		/// <summary>
		/// Read from the string resources through MainActivity, so this throws if it is read before
		/// the constructor has run; the same holds for AppId.
		/// </summary>
		public static string AppNome
        {
            get
            {
                return MainActivity.GetString(Resource.String.app_nome);
            }
        }

        public static string AppId
        {
            get
            {
                return MainActivity.GetString(Resource.String.app_agent_id);
            }
        }
        public static string AppToken
        {
            get
            {
                return "APP_TOKEN_PLACEHOLDER";
            }
        }
        /// <summary>
        /// Used as the prefix of the encryption key in SaveSenha and SenhaConfere, so changing it
        /// makes every saved password hash stop matching.
        /// </summary>
        public static string AppSecret
        {
            get
            {
                return "APP_SECRET_PLACEHOLDER";
            }
        }
        public ConfigApp ConfigApp { get; set; }

		/// <summary>
		/// waiting is true when a busy state starts and false when it ends.
		/// </summary>
		public delegate void WaitChangedEventHandler(object sender, bool waiting);
        public event WaitChangedEventHandler WaitChanged;

        private bool inLogon = false;
        /// <summary>
        /// Raises WaitChanged on the UI thread so subscribers can touch views. With no subscriber
        /// it does nothing. Call Wait(false) to end the busy state.
        /// </summary>
        public void Wait(bool waiting = true)
        {
            if (WaitChanged != null)
            {
                MainActivity.RunOnUiThread(new Action(() => { WaitChanged(this, waiting); }));
            }
        }
		public RestClient RestClient { get; set; }
		public RealTClient RealTClient { get; set; }
		public Logger Logger { get; set; }
		public LoggerAposta LoggerAposta { get; set; }

		/// <summary>
		/// Stored under the key "InitialAppServiceUrl2". An empty stored value is replaced by a
		/// fixed default server address, so the getter never returns an empty string.
		/// </summary>
		public string InitialAppServiceUrl
        {
            set
            {
                ConfigApp.Save("InitialAppServiceUrl2", value, true);
            }
            get
            {
                string ret = ConfigApp.Load("InitialAppServiceUrl2", "", true);
                if (ret.Length == 0) ret = "https://app1.obvovio.com";
                return ret;
            }
        }
        /// <summary>
        /// A stored value of zero or less, including the 0 returned when nothing is saved, reads
        /// back as 30.
        /// </summary>
        public int AppServiceTimeOut
        {
            set
            {
                ConfigApp.Save("AppServiceTimeOut", value, true);
            }
            get
            {
                int ret = ConfigApp.Load("AppServiceTimeOut", 0, true);
                if (ret <= 0) ret= 30;
                return ret;
            }
        }
        /// <summary>
        /// Unlike InitialAppServiceUrl, this has no fallback and returns "" when nothing is saved;
        /// the same holds for InitialServerPublicUrl.
        /// </summary>
        public string InitialApiResourceUrl
        {
            set
            {
                ConfigApp.Save("InitialApiResourceUrl", value, true);
            }
            get
            {
                return ConfigApp.Load("InitialApiResourceUrl", "", true);
            }
        }
        public string InitialServerPublicUrl
        {
            set
            {
                ConfigApp.Save("InitialServerPublicUrl", value, true);
            }
            get
            {
                return ConfigApp.Load("InitialServerPublicUrl", "", true);
            }
        }
        /// <summary>
        /// Encrypts the password with DES, keyed by AppSecret plus the login, then stores only the
        /// MD5 hash of that ciphertext under "hashsenha2". Any earlier hash is replaced, so one
        /// password is kept per device.
        /// </summary>
        public void SaveSenha(string login, string senha)
        {
            string senhaaux = Utils.GerarMD5Hash(Crypto.Encrypt(senha, Contexto.AppSecret + login, Crypto.ENAlgorithm.DES));
            ConfigApp.Save("hashsenha2", senhaaux, true);
        }
        /// <summary>
        /// Repeats the SaveSenha computation with the logged-in user's LoginId and compares the
        /// result with the stored hash. It returns false when no hash is saved or no user is logged
        /// in, and a password saved under a different login never matches.
        /// </summary>
        public bool SenhaConfere(string senhainformada)
        {
            string hashsenha2 = ConfigApp.Load("hashsenha2", "", true);
            if (hashsenha2 == "")
                return false;

            if (!HasUsuario)
                return false;

            string senhasalva = Crypto.Encrypt(senhainformada, Contexto.AppSecret + AuthResp.Identidade.LoginId, Crypto.ENAlgorithm.DES);
            senhasalva = Utils.GerarMD5Hash(senhasalva);
            return senhasalva.Equals(hashsenha2);
        }

		protected string pSessaoToken = "";
		protected DateTime lastdetectedinbackground = DateTime.MinValue;
		/// <summary>
		/// These start at a fixed early date, so elapsed-time comparisons against them treat the
		/// related refreshes as long overdue until they are first set.
		/// </summary>
		protected DateTime lastrefreshextlocal = new DateTime(1970, 1, 1);
        protected DateTime lastrefreshrifalocal = new DateTime(1970, 1, 1);
        protected DateTime lastrefresbolaodezenalocal = new DateTime(1970, 1, 1);
        protected DateTime lastrefreshbolaolocal = new DateTime(1970, 1, 1);
        protected DateTime lastdownloadext = new DateTime(1970, 1, 1);
		protected DateTime lastdownloadevt = new DateTime(1970, 1, 1);

        /// <summary>
        /// These start at construction time, so their intervals count from app startup.
        /// </summary>
        protected DateTime lastsendping = DateTime.Now;
        protected DateTime last5em5min = DateTime.Now;
        protected DateTime last30em30min = DateTime.Now;
		protected DateTime last60em60min = DateTime.Now;
		public List<TipoAposta.ENTipo> StatusApostasPremiadasLiberados = new List<TipoAposta.ENTipo>();
        /// <summary>
        /// Seeded from the current millisecond, which gives only 1000 possible seeds; Random
        /// instances created in the same millisecond produce the same sequence.
        /// </summary>
        public Random Rnd = new Random(DateTime.Now.Millisecond);

		List<ModalidadeEvento> pModalidadesEvento = new List<ModalidadeEvento>();


        string TStampExtracoes = "";
        List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();
        public List<ExtracaoWorkForceAux> ExtracoesSuper6x = new List<ExtracaoWorkForceAux>();
        public List<ExtracaoWorkForceAux> ExtracoesSuper5x = new List<ExtracaoWorkForceAux>();
        public List<ExtracaoWorkForceAux> ExtracoesZoox = new List<ExtracaoWorkForceAux>();
        public List<ExtracaoWorkForceAux> ExtracoesKeno = new List<ExtracaoWorkForceAux>();
        public List<ExtracaoWorkForceAux> ExtracoesQuinaSorte = new List<ExtracaoWorkForceAux>();
        public List<ExtracaoWorkForceAux> ExtracoesSenaSorte = new List<ExtracaoWorkForceAux>();
        public List<ExtracaoWorkForceAux> ExtracoesTimeCerto = new List<ExtracaoWorkForceAux>();
        public List<ExtracaoWorkForceAux> ExtracoesBolaoDralero = new List<ExtracaoWorkForceAux>();
        public List<ExtracaoWorkForceAux> ExtracoesLotinhax = new List<ExtracaoWorkForceAux>();
        public List<ExtracaoWorkForceAux> ExtracoesSuperRifa = new List<ExtracaoWorkForceAux>();
        public List<ExtracaoWorkForceAux> ExtracoesLotinhaZenvivik= new List<ExtracaoWorkForceAux>();
        public List<ExtracaoWorkForceAux> ExtracoesBingo = new List<ExtracaoWorkForceAux>();
        public List<ExtracaoWorkForceAux> ExtracoesSuperMania = new List<ExtracaoWorkForceAux>();

        ExtracaoWorkForceAux semaforoext = new ExtracaoWorkForceAux();


        public List<RifaWorkForceAux> Rifas = new List<RifaWorkForceAux>();
        public DateTime CacheRifaLastLoad = new DateTime(1970, 1, 1);
        public string CacheRifaTStamp = "";
        public string CacheRifaTStampPaginando = "";

        /// <summary>
        /// Keyed by a long id. LastLoadRifaNumero keeps the load time for the same key whose list
        /// RetRifaNumero holds.
        /// </summary>
        public Dictionary<long, List<string>> RetRifaNumero = new Dictionary<long, List<string>>();
        public Dictionary<long, DateTime> LastLoadRifaNumero = new Dictionary<long, DateTime>();


        Dictionary<string, DateTime> CanaisRifaAgendadosParaCancelarAssinatura = new Dictionary<string, DateTime>();
        string[] CanaisRifa = { "ATURIFA" };


        public List<BolaoWorkForce> Boloes = new List<BolaoWorkForce>();
        public DateTime CacheBolaoLastLoad = new DateTime(1970, 1, 1);
        public string CacheBolaoTStamp = "";
        public string CacheBolaoTStampPaginando = "";

        Dictionary<string, DateTime> CanaisBolaoAgendadosParaCancelarAssinatura = new Dictionary<string, DateTime>();
        string[] CanaisBolao = { "ATUBOLAO" };

        public List<BolaoDezenaWorkForceAux> BolaoDezenas = new List<BolaoDezenaWorkForceAux>();
        public DateTime CacheBolaoDezenaLastLoad = new DateTime(1970, 1, 1);
        public string CacheBolaoDezenaTStamp = "";
        public string CacheBolaoDezenaTStampPaginando = "";


        Dictionary<string, DateTime> CanaisBolaoDezenaAgendadosParaCancelarAssinatura = new Dictionary<string, DateTime>();
        string[] CanaisBolaoDezena = { "ATUBOLAODEZENA" };
        Random rnd = new Random(DateTime.Now.Millisecond);
        string lastnsunow = "";

        public List<EventoWorkForce> Eventos = new List<EventoWorkForce>();
        Dictionary<string, DateTime> CacheEventoLastLoad = new Dictionary<string, DateTime>();
        Dictionary<string, string> CacheEventosTStamp = new Dictionary<string, string>();
        Dictionary<string, string> CacheEventosTStampPaginando = new Dictionary<string, string>();
        Dictionary<string, DateTime> CacheOddLastLoad = new Dictionary<string, DateTime>();

        public Dictionary<string, DateTime> Alive = new Dictionary<string, DateTime>();
        string lastalive = "";
        public ProdutosTerceiros ProdutosTerceiros = new ProdutosTerceiros();
        public DateTime CacheProdutosTerceirosLastLoad = new DateTime(1970, 1, 1);

        private AuthReqWorkForceIV areq;
        public PadraoAgenteWorkForce PadraoAgenteLogado;
        public ConfigAgente ConfigAgente;

        private GTimer Timer;
        private GTimer Timer10;
        private GTimer TimerEvento;

        public AuthRespWorkForceIV AuthResp;

        public List<AgenciaBaseWorkForceII> xAgenciasGeral;
        int qtagimp = 0;
        public List<SupervisorBaseWorkForce> xSupervisoresGeral;
        int qtsupimp = 0;
        ENModoOperacao pModoOperacao = ENModoOperacao.Normal;

        long eio;
        EventoWorkForce eo;
        bool eons;
        int mo;
        int cmridev;
        decimal ctxevpm;
        decimal ctxevav;
        decimal dtxevpm;
        decimal dtxevav;
        RifaJBNumeroWorkForce retRifaJBNumero;
        DateTime LastLoadRifaJBNumero;

    }
}
