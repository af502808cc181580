// Stand-in for the app's back-end server: its state. It starts from data.json (users, agencies, supervisors,
// agent standards with the product tables, draws, events, raffles, pools, treasury accounts, clients) and keeps
// what the app sends: sessions, bets, treasury entries, accountings, agreements, registrations, logs.
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Impressora;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace AppServer;

public class ApiErro(int status, string mensagem) : Exception(mensagem)
{
	public int Status { get; } = status;
}

public class Usuario
{
	public int UsuarioId;
	public string LoginId = "", Senha = "", Nome = "", Titulo = "";
	public bool Administrador;
	public List<string> Permissoes = new();
	public string ExigenciaLocalizacao = "";
	// The message the user is shown at logon ("#novidade" in it opens the news page).
	public string Mensagem = "";
	public int AgenteId, SupervisorId;
	public List<UsuarioContaTesourariaWorkforce> ContasHabilitadas = new();
	// When the password was last changed and for how many days it lasts from then.
	public DateTime SenhaAlterada;
	public int DiasSenha;
}

public class Cliente
{
	public int ClienteId;
	public string Nome = "", Telefone = "", Email = "", Apelido = "", LoginId = "", Senha = "";
	public decimal VlSaldo;
}

// A draw as the data file holds it: the work-force fields plus its results once drawn.
public class ExtracaoDado : ExtracaoWorkForce
{
	public List<string> Resultados;
	// When set, the draw is that many minutes after the server starts (a draw that happens while it runs).
	public int Minutos;
}

public class EventoDado : EventoWorkForce
{
	public string Resultado;
	public List<EventoFullMercadoWorkforce> Mercados = new();
}

public class RifaDado : RifaWorkForce
{
	public int PracaRifaId;
	public string Resultado;
}

public class BolaoDezenaDado : BolaoDezenaWorkForce
{
	public int PracaRifaId;
	public string Resultado;
	public List<string> Extracoes = new();
}

public class Dados
{
	public DateTime Hoje;
	// The app version the back-end offers; an accounting compares it with the one the tablet logged on with.
	public string AppVersao = "";
	public List<Usuario> Usuarios = new();
	public List<AgenteWorkForceII> Agentes = new();
	public List<AgenciaWorkForceII> Agencias = new();
	public List<SupervisorWorkForce> Supervisores = new();
	public List<PadraoAgenteWorkForce> PadroesAgente = new();
	public ConfigsWorkForceComumIII ConfigsComum;
	public List<ModalidadeWorkForce2> Modalidades = new();
	public List<ModalidadeRoteiroWorkForce> ModalidadeRoteiros = new();
	public List<RoteiroWorkForce> Roteiros = new();
	public List<ModalidadeEvento> ModalidadesEvento = new();
	public List<GrupoOdd> GruposOdd = new();
	public Dictionary<string, int[]> Sorteios = new();
	public List<ExtracaoDado> Extracoes = new();
	public List<EventoDado> Eventos = new();
	public List<RifaDado> Rifas = new();
	public List<BolaoWorkForce> Boloes = new();
	public List<BolaoDezenaDado> BolaoDezenas = new();
	public List<ContaTesourariaSaldoInfo> Contas = new();
	public List<Cliente> Clientes = new();
	// Bets already placed before the server starts (settled against their draws like any other).
	public List<Registro> Apostas = new();
	public List<CampanhaNacionalCap> Campanhas = new();
	public JArray Destaques = new();
}

// A bet as kept: what the app sent, the bet's figures and its slip.
public class Registro
{
	public ApostaInfo Info;
	public object Req;
	public Slip Slip;
	public List<string> Numeros = new();
}

public class Sessao
{
	public string Token;
	public Usuario Usuario;
	public string AppVersao;
}

public partial class State
{
	public Dados D;
	public Dictionary<string, Sessao> Sessoes = new();
	public List<Registro> Apostas = new();
	public List<LancamentoTesourariaInfo> Lancamentos = new();
	public List<PrestacaoContas> Prestacoes = new();
	public List<AgenciaDetalheAcordo> Acordos = new();
	public List<BorderoSupervisor> Borderos = new();
	public Dictionary<string, (RegistroUsuarioReq Req, string TokenTel, string TokenEmail, RegistroUsuarioResp Resp)> Registros = new();
	public Dictionary<long, (SaqueClienteReq Req, string Token, SaqueClienteResp Resp)> Saques = new();
	public Dictionary<string, Slip> Apanhas = new();
	public List<object> Logs = new();
	long seq = 1000;
	public long NextId() => ++seq;

	public static State Load(string file)
	{
		var js = new JsonSerializer { DateParseHandling = DateParseHandling.DateTime };
		JObject o;
		using (var r = new JsonTextReader(new StreamReader(file)) { DateParseHandling = DateParseHandling.DateTime })
			o = JObject.Load(r);
		// Every date in the file is given relative to its "Hoje"; they are moved so that "Hoje" is today.
		var shift = DateTime.Today - o.Value<DateTime>("Hoje");
		foreach (var v in o.Descendants().OfType<JValue>().Where(v => v.Type == JTokenType.Date).ToList())
			v.Value = ((DateTime)v.Value).Add(shift);
		var d = o.ToObject<Dados>(js);
		foreach (var e in d.Extracoes.Where(e => e.Minutos != 0)) e.D = DateTime.Now.AddMinutes(e.Minutos);
		return new State { D = d, Apostas = d.Apostas };
	}

	// ---- lookups ----
	public AgenciaWorkForceII Agencia(long id) => D.Agencias.FirstOrDefault(a => a.AgenciaId == id) ?? throw new ApiErro(404, "Agência " + id + " não localizada");
	public SupervisorWorkForce Supervisor(long id) => D.Supervisores.FirstOrDefault(s => s.SupervisorId == id) ?? throw new ApiErro(404, "Supervisor " + id + " não localizado");
	public AgenteWorkForceII Agente(long id) => D.Agentes.FirstOrDefault(a => a.AgenteId == id);
	public Cliente Cliente(int id) => D.Clientes.FirstOrDefault(c => c.ClienteId == id) ?? throw new ApiErro(404, "Cliente " + id + " não localizado");
	public Cliente ClientePorTelefone(string tel) => D.Clientes.FirstOrDefault(c => Digitos(c.Telefone) == Digitos(tel)) ?? throw new ApiErro(404, "Cliente não localizado para o telefone " + tel);
	public PadraoAgenteWorkForce Padrao(int id) => D.PadroesAgente.FirstOrDefault(p => p.PadraoAgenteId == id);
	public ExtracaoDado ExtracaoDe(long id) => D.Extracoes.FirstOrDefault(e => e.EI == id) ?? throw new ApiErro(404, "Extração " + id + " não localizada");
	public Registro ApostaDe(long id) => Apostas.FirstOrDefault(a => a.Info.ApostaId == id) ?? throw new ApiErro(404, "Aposta não localizada");
	public List<AgenciaWorkForceII> AgenciasDoSupervisor(SupervisorWorkForce s) => D.Agencias.Where(a => s.Geral || s.Roteiros == null || s.Roteiros.Count == 0 || s.Roteiros.Any(r => r.RId == a.RoteiroId)).ToList();
	static string Digitos(string s) => new string((s ?? "").Where(char.IsDigit).ToArray());

	public static string Hash(object o) => Convert.ToHexString(MD5.HashData(Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(o))));

	// ---- treasury ----
	public ContaTesourariaSaldoInfo Conta(int id) => D.Contas.FirstOrDefault(c => c.ContaTesourariaId == id) ?? throw new ApiErro(404, "Conta " + id + " não localizada");
	public decimal Saldo(int conta) => Conta(conta).VlSaldo + Lancamentos.Where(l => l.ContaTesourariaId == conta).Sum(l => l.Valor);

	// The treasury events' ids, fixed as the app knows them: the kinds of EventoTesouraria.ENTipo where one fits.
	static readonly Dictionary<string, int> Eventos = new()
	{
		["Suprimento"] = (int)EventoTesouraria.ENTipo.SuprimentoEspecie, ["Retirada"] = (int)EventoTesouraria.ENTipo.RetiradaEspecie,
		["Pagamento de Prêmio"] = (int)EventoTesouraria.ENTipo.CambioPremio, ["Transferência"] = (int)EventoTesouraria.ENTipo.Transferencia,
		["Venda de Aposta"] = 10, ["Cancelamento de Aposta"] = 11, ["Depósito de Cliente"] = 12, ["Saque de Cliente"] = 13, ["Acordo de Agência"] = 14, ["Apanha"] = 15
	};

	// Books value on conta (and its opposite on destino when given); returns the entry on conta.
	public LancamentoTesourariaInfo Lancar(int conta, decimal valor, string historico, string evento, int destino = 0, long apostaId = 0, string referencia = "")
	{
		var id = NextId();
		LancamentoTesourariaInfo L(int c, decimal v, int outra) => new()
		{
			LancamentoTesourariaId = id, Data = DateTime.Now, ContaTesourariaId = c, ContaTesourariaDestinoId = outra, Valor = v,
			Historico = historico, EventoTesourariaNome = evento, EventoTesourariaId = Eventos.TryGetValue(evento, out var ev) ? ev : 99,
			ContaTesourariaNome = Conta(c).Nome, ContaTesourariaDestinoNome = outra == 0 ? "" : Conta(outra).Nome, ApostaId = apostaId, Referencia = referencia, Origem = evento, Tag = ""
		};
		var l = L(conta, valor, destino);
		Lancamentos.Add(l);
		if (destino != 0) Lancamentos.Add(L(destino, -valor, conta));
		return l;
	}

	// What an accounting itself accounts for, the amount its collection (Apanha) takes: its final balance less the one it
	// opened with (the previous accounting's, collected apart), not counting the collections of earlier ones it holds.
	public static decimal ValorApanha(PrestacaoContas p) =>
		p.VlSaldoFinal - (p.PrestacaoContasIdAnterior == 0 ? 0 : p.VlSaldoInicial) - (p.Detalhes ?? new()).Where(d => d.EventoTesourariaId == Eventos["Apanha"]).Sum(d => d.Valor);

	// ---- slips: plain lines, the printer prints them as they come ----
	public static Slip Slip(ENModelo modelo, params IEnumerable<string>[] partes) => new() { ModeloImpressora = modelo, Script = string.Join("\n", partes.SelectMany(p => p)) };
	public static IEnumerable<string> L(params string[] linhas) => linhas;
	public static string V(decimal v) => v.ToString("#,##0.00", new System.Globalization.CultureInfo("pt-BR"));

	// ---- draws: results come from the file, or are drawn when the draw's time has passed ----
	public List<string> Resultado(ExtracaoDado e)
	{
		if (e.Resultados != null && e.Resultados.Count > 0) return e.Resultados;
		if (e.D > DateTime.Now) return null;
		var f = D.Sorteios.TryGetValue(e.T.ToString(), out var x) ? x : new[] { 5, 10000 };
		var rnd = new Random((int)(e.EI % int.MaxValue));
		var r = new List<string>();
		while (r.Count < f[0])
		{
			var n = rnd.Next(f[1] == 10000 ? 0 : 1, f[1] == 10000 ? 10000 : f[1] + 1).ToString(f[1] == 10000 ? "0000" : "00");
			if (f[1] == 10000 || !r.Contains(n)) r.Add(n);
		}
		return e.Resultados = r;
	}

	public ExtracaoDado Atualizar(ExtracaoDado e)
	{
		if (e.St == Extracao.ENStatus.Aberta && e.D.AddMinutes(-e.O) <= DateTime.Now) e.St = Extracao.ENStatus.Fechada;
		if (e.St != Extracao.ENStatus.Cancelada && Resultado(e) != null) e.St = Extracao.ENStatus.Finalizada;
		return e;
	}

	// ---- bets: settled against their draw's results ----
	public Registro Apurar(Registro r)
	{
		var i = r.Info;
		if (i.Status != Aposta.ENStatus.Aberta) return r;
		var e = D.Extracoes.FirstOrDefault(x => x.EI == i.ExtracaoId);
		var res = e != null ? Resultado(Atualizar(e))
			: D.Rifas.FirstOrDefault(x => x.Ri == i.RifaId && i.RifaId != 0)?.Resultado?.Split(' ').ToList()
			?? D.BolaoDezenas.FirstOrDefault(x => x.Bi == i.BolaoDezenaId && i.BolaoDezenaId != 0)?.Resultado?.Split(' ').ToList();
		if (res == null || r.Numeros.Count == 0) return r;
		// A choice of numbers wins when all of them were drawn; a four-digit draw is won by the numbers that end its
		// first prize ("G05": the group of its last two digits); a raffle by its drawn number; a Zoo bet by its plays
		// that hit (PremioZoo), which pay it.
		var tab = i.Zoo?.Count > 0 ? Padrao(Agencia(i.AgenciaId).PadraoAgenteId).TabelaZoo : null;
		foreach (var z in tab == null ? new() : i.Zoo)
			z.Resultado = (z.VlPremio = PremioZoo(tab, z, res)) > 0 ? ModalidadeZoo.ENResultado.Vencedora : ModalidadeZoo.ENResultado.Perdedora;
		bool ganhou = tab != null ? i.Zoo.Any(z => z.VlPremio > 0) : r.Numeros.Any(n => res[0].Length == 4
			? (n.StartsWith('G') ? int.Parse(n[1..]) == Grupo(res[0]) : res[0].EndsWith(n))
			: n.Split(' ').All(res.Contains));
		i.Status = ganhou ? Aposta.ENStatus.Premiada : Aposta.ENStatus.Apurada;
		i.VlPremio = !ganhou ? 0 : tab != null ? i.Zoo.Sum(z => z.VlPremio) : i.VlPremioMaximo;
		i.VlPendente = i.VlPremio - i.VlPago;
		return r;
	}

	static int Grupo(string premio) { var dz = int.Parse(premio[^2..]); return ((dz == 0 ? 100 : dz) - 1) / 4 + 1; }

	// A Zoo play pays, for each of its numbers (GetSelecaoLista) on each prize position it covers (GetCorridasLista) that
	// the result hits, its modality's factor in the agent's Zoo table times the value on that fraction; with no result,
	// what it pays at most. A number hits a prize it ends, a group one whose last two digits are of it; the numbers of a
	// combination ("05,12") must all hit prizes of the position.
	public static decimal PremioZoo(TabelaZoo tab, ApostaZooInfo z, List<string> res)
	{
		var m = z.ModalidadeZooId;
		return ModalidadeZoo.GetSelecaoLista(m, z.Selecao, z.Complemento ?? "").SelectMany(s => ModalidadeZoo.GetCorridasLista(m, z.Corridas ?? "").Select(p => (s, p)))
			.Where(f => res == null || f.s.TrimEnd('+', 'M').Split(',', '-').All(n => f.p.Where(char.IsDigit).Select(d => res.ElementAtOrDefault(d == '0' ? 9 : d - '1'))
				.Any(pr => pr != null && (ModalidadeZoo.EGrupo(m) ? int.TryParse(n, out var g) && Grupo(pr) == g : pr.EndsWith(n)))))
			.Sum(f => Fator(tab, m, f.s.TrimEnd('+', 'M'), f.p) * z.ValorFracao);
	}

	// The factor of the modality's band (Faixa + modality): by position where it pays by position (Milhar POP), its best
	// where it pays by hits (Loto); a combined modality with no factor of its own pays as Milhar, Centena, Dezena or Unidade
	// by the digits of the number.
	static decimal Fator(TabelaZoo tab, ModalidadeZoo.ENModalidadeZoo m, string n, string p)
	{
		static decimal Ft(object faixa, string nome) => faixa?.GetType().GetProperty(nome)?.GetValue(faixa) as decimal? ?? 0;
		var faixa = Get(tab, "Faixa" + m);
		return new[] { Ft(faixa, "FtPremio" + p), Ft(faixa, "FtPremio"), Ft(faixa, "FtPremio5"),
			n.Length is > 0 and < 5 && n.All(char.IsDigit) ? Ft(Get(tab, "Faixa" + new[] { "U", "DZ", "C", "M" }[n.Length - 1]), "FtPremio") : 0 }.FirstOrDefault(x => x > 0);
	}

	// ---- query filter: the Where of a QueryReq, e.g. "Data >= '2024/01/01' and Data < '2024/01/08' And Tipo In ( 1 , 2 )".
	// Fields are looked up on the given objects in turn; a field none of them has doesn't filter.
	public static bool Filtra(string where, params object[] objs)
	{
		if (string.IsNullOrWhiteSpace(where)) return true;
		foreach (var parte in Regex.Split(where, @"\s+and\s+", RegexOptions.IgnoreCase))
		{
			var m = Regex.Match(parte.Trim(), @"^\(?\s*(\w+)\s*(>=|<=|<>|=|<|>|\bin\b)\s*(.+?)\s*\)?$", RegexOptions.IgnoreCase);
			if (!m.Success) continue;
			var v = objs.Select(o => o?.GetType().GetProperty(m.Groups[1].Value)?.GetValue(o) ?? o?.GetType().GetField(m.Groups[1].Value)?.GetValue(o)).FirstOrDefault(x => x != null);
			if (v == null) continue;
			var op = m.Groups[2].Value.ToLower();
			var val = m.Groups[3].Value.Trim();
			if (op == "in")
			{
				var itens = val.Trim('(', ')', ' ').Split(',').Select(s => s.Trim().Trim('\'')).ToList();
				if (!itens.Any(s => Compara(v, s) == 0)) return false;
				continue;
			}
			var c = Compara(v, val.Trim('\''));
			if (!(op switch { ">=" => c >= 0, "<=" => c <= 0, ">" => c > 0, "<" => c < 0, "<>" => c != 0, _ => c == 0 })) return false;
		}
		return true;
	}

	static int Compara(object v, string s)
	{
		if (v is DateTime d) return d.CompareTo(DateTime.Parse(s.Replace('/', '-'), System.Globalization.CultureInfo.InvariantCulture));
		if (v is Enum || v is int || v is long || v is decimal || v is short || v is double)
			return decimal.TryParse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out var n) ? Convert.ToDecimal(v).CompareTo(n) : string.Compare(v.ToString(), s, true);
		return string.Compare(v.ToString(), s, StringComparison.OrdinalIgnoreCase);
	}
}
