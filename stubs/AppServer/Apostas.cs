// Stand-in for the app's back-end server: emission of bets. Every product's emit request becomes one kept bet per
// draw it names (or one bet when it names none), booked on the agency's treasury account, with its slip text.
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Impressora;
using Newtonsoft.Json;

namespace AppServer;

public partial class State
{
	static void Set(object o, string name, object v) { var p = o.GetType().GetProperty(name); if (p != null && p.CanWrite) p.SetValue(o, v); }
	static object Get(object o, string name) => o.GetType().GetProperty(name)?.GetValue(o);

	public decimal Disponivel(AgenciaWorkForceII a) => a.VlLimite + a.VlLimiteExtra - Saldo(a.ContaTesourariaId);

	// One bet per draw in extracoes (one with no draw when empty). numeros are the choices the bet is settled on,
	// selecao the text of the choice; fill completes the bet's info (raffle, pool, odds...). The app sends the values of
	// one game on one draw, which each draw's bet takes jogos times (its prize stays that of a game); jogos 0 (Bingo):
	// they are the lot's total, split over its draws (fill gives each its share).
	public List<TDet> Emitir<TDet>(EmitirApostaReqBase q, Call c, List<long> extracoes, List<string> numeros, string selecao, decimal jogos, Action<ApostaInfo> fill = null) where TDet : new()
	{
		var u = c.U;
		var ag = Agencia(q.AgenciaId);
		var pad = Padrao(ag.PadraoAgenteId);
		if (q.VlApostaBruta <= 0) throw new ApiErro(400, "Valor da aposta inválido");
		var exts = (extracoes == null || extracoes.Count == 0) ? new List<ExtracaoDado> { null } : extracoes.Select(ExtracaoDe).ToList();
		foreach (var e in exts.Where(x => x != null))
			if (Atualizar(e).St != Extracao.ENStatus.Aberta) throw new ApiErro(400, "Extração " + e.No + " fechada");
		var n = exts.Count;
		decimal P(decimal v) => jogos == 0 ? v / n : v * jogos;
		if (ag.VlLimite > 0 && P(q.VlApostaLiquida) * n > Disponivel(ag)) throw new ApiErro(400, "Limite da agência insuficiente. Disponível " + V(Disponivel(ag)));
		var r = new List<TDet>();
		foreach (var e in exts)
		{
			var id = NextId();
			var i = new ApostaInfo
			{
				ApostaId = id, SequenciaId = id, Localizador = 1000000000000 + id * 37, Referencia = q.Referencia ?? "", ClienteId = q.ClienteId,
				AgenciaId = ag.AgenciaId, AgenciaNome = ag.Nome, AgenteId = q.AgenteId, AgenteNome = Agente(q.AgenteId)?.Nome ?? u.Nome, Emissao = DateTime.Now,
				Status = Aposta.ENStatus.Aberta, QtJogo = q.QtJogo, TipoApostaId = q.TipoApostaId, TipoApostaNome = q.TipoApostaId.ToString(),
				VlApostaBruta = P(q.VlApostaBruta), VlApostaLiquida = P(q.VlApostaLiquida), VlComissaoColocacao = P(q.VlComissaoColocacao), VlRecebido = P(q.VlRecebido),
				VlPremioMaximo = q.VlPremioMaximo / (jogos == 0 ? n : 1), VlPremioCotado = q.VlPremioCotado / (jogos == 0 ? n : 1), TxPremioCotado = q.TxPremioCotado, TxPremioOriginal = q.TxPremioCotado,
				FinalizadoraId = q.FinalizadoraId, Observacao = q.Observacao ?? "", Nsu = q.Nsu2 ?? "", Selecao = selecao, UsuarioIdCriacao = u.UsuarioId,
				DestinoSlip = q.DestinoSlip, QtImpressao = 1, Logs = new(), Odds = new(), Zoo = new(), EventosBolao = new(), CartelasBingo = new(), LancamentosTesouraria = new(),
				ExtracaoId = e?.EI ?? 0, ExtracaoNome = e?.No ?? "", ExtracaoData = e?.D ?? default, PracaExtracaoId = e?.P ?? 0, Corridas = Get(q, "Corridas") as string ?? ""
			};
			fill?.Invoke(i);
			var reg = new Registro { Info = i, Req = q, Numeros = numeros ?? new() };
			reg.Slip = Slip(q.ModeloImpressora,
				L(ag.Nome, "Agente: " + i.AgenteNome, q.TipoApostaId + (e == null ? "" : " - " + e.No + " " + e.D.ToString("dd/MM/yyyy HH:mm")),
				  "Emissão: " + i.Emissao.ToString("dd/MM/yyyy HH:mm:ss"), "Localizador: " + i.Localizador, "Jogo: " + i.Selecao,
				  "Valor: " + V(i.VlApostaBruta), "Prêmio máximo: " + V(i.VlPremioMaximo)),
				L(i.Referencia == "" ? "" : "Cliente: " + i.Referencia, pad?.MensagemSlip ?? ""));
			Apostas.Add(reg);
			i.LancamentosTesouraria.Add(Lancar(ag.ContaTesourariaId, i.VlApostaLiquida, "Aposta " + i.Localizador, "Venda de Aposta", 0, id));
			var d = new TDet();
			foreach (var (k, v) in new (string, object)[] { ("ApostaId", id), ("Emissao", i.Emissao), ("Localizador", i.Localizador), ("UrlConsulta", c.Host + "/consulta/" + i.Localizador),
				("Slip", reg.Slip), ("ExtracaoId", i.ExtracaoId), ("ExtracaoData", i.ExtracaoData), ("ExtracaoNome", i.ExtracaoNome), ("ExtracaoLabelHora", e?.Lh ?? ""),
				("Selecao", i.Selecao), ("DestinoSlip", q.DestinoSlip), ("UsuarioIdCriacao", u.UsuarioId), ("Mensagem", ""), ("RetornoProcessamento", new RetornoProcessamento()),
				("DetalheCliente", q.ClienteId == 0 ? null : DetalheCliente(q.ClienteId)) })
				Set(d, k, v);
			r.Add(d);
		}
		return r;
	}

	// The answer of the products that emit a batch: LoteCriacaoId, SaldoLimite and one detail per bet.
	public TResp Lote<TResp, TDet>(EmitirApostaReqBase q, Call c, List<long> extracoes, List<string> numeros, string selecao, decimal jogos, Action<ApostaInfo> fill = null) where TResp : new() where TDet : new()
	{
		var r = new TResp();
		var dets = Emitir<TDet>(q, c, extracoes, numeros, selecao, jogos, fill);
		Set(r, "LoteCriacaoId", NextId());
		Set(r, "Detalhes", dets);
		Set(r, "SaldoLimite", Disponivel(Agencia(q.AgenciaId)));
		Set(r, "RetornoProcessamento", new RetornoProcessamento());
		return r;
	}

	// The answer of the products that emit one bet (sports, pools, raffles).
	public TResp Uma<TResp>(EmitirApostaReqBase q, Call c, List<string> numeros, string selecao, Action<ApostaInfo> fill) where TResp : new()
	{
		var r = Emitir<TResp>(q, c, null, numeros, selecao, 1, fill)[0];
		Set(r, "SaldoLimite", Disponivel(Agencia(q.AgenciaId)));
		Set(r, "MensagemServidor", "");
		return r;
	}

	public DetalheClienteAtualizado DetalheCliente(int clienteId)
	{
		var cl = Cliente(clienteId);
		return new DetalheClienteAtualizado { VlSaldoContaTesouraria = cl.VlSaldo, VlDisponivelAposta = cl.VlSaldo, VlDisponivelSaque = cl.VlSaldo };
	}

	public static List<string> Dezenas(List<List<int>> s) => (s ?? new()).Select(l => string.Join(" ", l.Select(x => x.ToString("00")))).ToList();
	public static string Texto(List<string> l) => string.Join(" | ", l);

	// Emit endpoints: path, request, answer; what the bet is settled on.
	public static void MapEmissoes()
	{
		void Loteria<TReq, TResp, TDet>(string p) where TReq : EmitirApostaReqBase where TResp : new() where TDet : new() =>
			Api.Post<TReq, TResp>("api/v1/root/aposta/emitir/" + p, (q, c) =>
			{
				var d = Dezenas(Get(q, "Selecoes") as List<List<int>>);
				return c.S.Lote<TResp, TDet>(q, c, Get(q, "Extracoes") as List<long>, d, Texto(d), d.Count);
			});
		Loteria<EmitirSeninhaReq, EmitirSeninhaResp, EmitirSeninhaRespDetalhe>("seninha");
		Loteria<EmitirQuininhaReq, EmitirQuininhaResp, EmitirQuininhaRespDetalhe>("Quininha");
		Loteria<EmitirKenoReq, EmitirKenoResp, EmitirKenoRespDetalhe>("Keno");
		Loteria<EmitirQuinaSorteReq, EmitirQuinaSorteResp, EmitirQuinaSorteRespDetalhe>("QuinaSorte");
		Loteria<EmitirSenaSorteReq, EmitirSenaSorteResp, EmitirSenaSorteRespDetalhe>("SenaSorte");
		Loteria<EmitirSuperManiaReq, EmitirSuperManiaResp, EmitirSuperManiaRespDetalhe>("SuperMania");
		Loteria<EmitirLotinhaReq, EmitirLotinhaResp, EmitirLotinhaRespDetalhe>("lotinha");
		Loteria<EmitirLotinhaZenvivikReq, EmitirLotinhaZenvivikResp, EmitirLotinhaZenvivikRespDetalhe>("lotinhazenvivik");
		Loteria<EmitirBolaoDraleroReq, EmitirBolaoDraleroResp, EmitirBolaoDraleroRespDetalhe>("BolaoDralero");

		void Numeros<TReq, TResp, TDet>(string p, string fmt) where TReq : EmitirApostaReqBase where TResp : new() where TDet : new() =>
			Api.Post<TReq, TResp>("api/v1/root/aposta/emitir/" + p, (q, c) =>
			{
				var d = ((Get(q, "Selecoes") as List<int>) ?? new()).Select(x => fmt == "G" ? "G" + x.ToString("00") : x.ToString(fmt)).ToList();
				// A game per number and prize position (Corridas).
				return c.S.Lote<TResp, TDet>(q, c, Get(q, "Extracoes") as List<long>, d, Texto(d) + (Get(q, "Corridas") is string co && co != "" ? " (" + co + ")" : ""),
					d.Count * Math.Max(1, (Get(q, "Corridas") as string ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries).Length));
			});
		Numeros<EmitirRifaMilharReq, EmitirRifaMilharResp, EmitirRifaMilharRespDetalhe>("RifaMilhar", "0000");
		Numeros<EmitirRifaCentenaReq, EmitirRifaCentenaResp, EmitirRifaCentenaRespDetalhe>("RifaCentena", "000");
		Numeros<EmitirRifaDezenaReq, EmitirRifaDezenaResp, EmitirRifaDezenaRespDetalhe>("RifaDezena", "00");
		Numeros<EmitirRifaGrupoReq, EmitirRifaGrupoResp, EmitirRifaGrupoRespDetalhe>("RifaGrupo", "G");
		Numeros<EmitirSuperRifaReq, EmitirSuperRifaResp, EmitirSuperRifaRespDetalhe>("SuperRifa", "0000");

		Api.Post<EmitirTimeCertoReq, EmitirTimeCertoResp>("api/v1/root/aposta/emitir/TimeCerto", (q, c) =>
		{
			var d = (q.Selecoes ?? new()).Select(x => x.Dezena).ToList();
			return c.S.Lote<EmitirTimeCertoResp, EmitirTimeCertoRespDetalhe>(q, c, q.Extracoes, d, string.Join(" | ", q.Selecoes.Select(x => x.Dezena + " " + x.Nome)), d.Count);
		});
		Api.Post<EmitirZooReq, EmitirZooResp>("api/v1/root/aposta/emitir/Zoo", (q, c) =>
		{
			var d = (q.Detalhes ?? new()).SelectMany(x => (x.Selecao ?? "").Split('-', ' ', ',', '/')).Where(x => x != "").ToList();
			var sel = string.Join(" | ", q.Detalhes.Select(x => x.ModalidadeZooId + " " + x.Selecao + " " + x.Corridas + " " + V(x.Valor)));
			// The value sent is that of the plays on one draw; the most they pay comes from the agent's Zoo table.
			var tab = c.S.Padrao(c.S.Agencia(q.AgenciaId).PadraoAgenteId).TabelaZoo;
			var r = c.S.Lote<EmitirZooResp, EmitirZooRespDetalhe>(q, c, q.Extracoes, d, sel, 1, i =>
			{
				i.Zoo = q.Detalhes.Select((x, k) => new ApostaZooInfo { Sequencia = k + 1, ModalidadeZooId = x.ModalidadeZooId, Corridas = x.Corridas, Complemento = x.Complemento, Selecao = x.Selecao, Valor = x.Valor, Rateado = x.Rateado, ValorTotal = x.ValorTotal, QtSelecao = x.QtSelecao, ValorNumero = x.ValorNumero, QtFracao = x.QtFracao, ValorFracao = x.ValorFracao }).ToList();
				i.VlPremioMaximo = i.Zoo.Sum(z => PremioZoo(tab, z, null));
			});
			// The lot's one slip holds every draw's bet.
			r.Slip = Slip(q.ModeloImpressora, r.Detalhes.SelectMany(x => L(c.S.ApostaDe(x.ApostaId).Slip.Script, "")));
			return r;
		});
		Api.Post<EmitirBingoReq, EmitirBingoResp>("api/v1/root/aposta/emitir/Bingo", (q, c) =>
		{
			// The lot's total is split by each draw's own cards.
			var r = c.S.Lote<EmitirBingoResp, EmitirBingoRespDetalhe>(q, c, q.Rodadas.Select(x => x.ExtracaoId).ToList(), new(), "", 0, i =>
			{
				var ro = q.Rodadas.First(x => x.ExtracaoId == i.ExtracaoId);
				var parte = ro.VlAposta / q.VlApostaBruta;
				(i.Selecao, i.VlApostaBruta, i.VlApostaLiquida, i.VlComissaoColocacao, i.VlRecebido, i.VlPremioMaximo) =
					(ro.QtCartelas + " cartela(s)", ro.VlAposta, q.VlApostaLiquida * parte, q.VlComissaoColocacao * parte, q.VlRecebido * parte, ro.VlPremioMaximo);
			});
			for (int k = 0; k < r.Detalhes.Count; k++)
			{
				var (d, ro) = (r.Detalhes[k], q.Rodadas[k]);
				var rnd = new Random((int)d.ApostaId);
				(d.SalaId, d.RodadaId, d.QtCartelas, d.VlCartela, d.VlAposta, d.VlPremioMaximo) = (ro.SalaId, ro.RodadaId, ro.QtCartelas, ro.VlCartela, ro.VlAposta, ro.VlPremioMaximo);
				d.Cartelas = Enumerable.Range(0, ro.QtCartelas).Select(j => new EmitirBingoRespDetalheCartela { CartelaId = c.S.NextId(), Numeros = string.Join(" ", Enumerable.Range(1, 75).OrderBy(_ => rnd.Next()).Take(15).OrderBy(x => x).Select(x => x.ToString("00"))) }).ToList();
				c.S.ApostaDe(d.ApostaId).Info.CartelasBingo = d.Cartelas.Select((x, j) => new ApostaCartelaBingoInfo { Sequencia = j + 1, SalaId = d.SalaId, RodadaId = d.RodadaId, CartelaId = x.CartelaId, Numeros = x.Numeros }).ToList();
			}
			return r;
		});

		Api.Post<EmitirApostaReq, EmitirApostaResp>("api/v1/root/aposta/emitir", (q, c) =>
		{
			var evs = q.Odds.Select(o => c.S.D.Eventos.FirstOrDefault(e => e.EI == o.EventoId) ?? throw new ApiErro(404, "Evento " + o.EventoId + " não localizado")).ToList();
			if (evs.FirstOrDefault(e => e.St != Evento.ENStatus.Aberto || e.Ini <= DateTime.Now) is EventoDado f) throw new ApiErro(400, "Evento " + f.No + " fechado");
			// Odds whose quote changed (or that are no longer offered) go back adjusted, and no bet is made.
			var ajustadas = q.Odds.Select((o, k) => (o, atual: (o.Cobertura == Mercado.ENCobertura.AV ? evs[k].OsAV : evs[k].OsPM)?.FirstOrDefault(x => x.MI == o.MercadoId && x.Od == o.Odd && (x.Fa ?? "") == (o.Faixa ?? ""))))
				.Where(x => x.atual == null || x.atual.Co != x.o.Cotacao)
				.Select(x => new EmitirApostaOdd { EventoId = x.o.EventoId, MercadoId = x.o.MercadoId, Odd = x.o.Odd, Faixa = x.o.Faixa, Cotacao = x.atual?.Co ?? 0, Rejeicao = x.atual == null ? "Odd " + x.o.Odd + " indisponível" : "" }).ToList();
			if (ajustadas.Count > 0) return new EmitirApostaResp { OddsAjustadas = ajustadas, MensagemServidor = "Cotações alteradas. Aceitar as novas cotações?", RetornoProcessamento = new() };
			var r = c.S.Uma<EmitirApostaResp>(q, c, new(), string.Join(" | ", q.Odds.Select(o => o.Odd + " " + o.Cotacao)), i =>
				i.Odds = q.Odds.Select((o, k) => new ApostaOddInfo { Sequencia = k + 1, EventoId = o.EventoId, MercadoId = o.MercadoId, Odd = o.Odd, Faixa = o.Faixa, Cotacao = o.Cotacao, Cobertura = o.Cobertura, EventoNome = evs[k].No, EventoInicioEvento = evs[k].Ini }).ToList());
			r.OddsAjustadas = new();
			return r;
		});
		Api.Post<EmitirBolaoReq, EmitirBolaoResp>("api/v1/root/aposta/emitir/Bolao", (q, c) =>
		{
			var b = c.S.D.Boloes.FirstOrDefault(x => x.Bi == q.BolaoId) ?? throw new ApiErro(404, "Bolão não localizado");
			if (b.St != Bolao.ENStatus.Aberto) throw new ApiErro(400, "Bolão fechado");
			return c.S.Uma<EmitirBolaoResp>(q, c, new(), string.Join(" | ", q.Eventos.Select(e => e.PlacarCasa + "x" + e.PlacarFora)), i =>
			{
				(i.BolaoId, i.BolaoNome, i.BolaoInicio) = (b.Bi, b.No, b.Ini);
				i.EventosBolao = q.Eventos.Select((e, k) => new ApostaBolaoInfo { Sequencia = k + 1, EventoId = e.EventoId, PlacarCasa = e.PlacarCasa, PlacarFora = e.PlacarFora, EventoNome = b.Evs?.FirstOrDefault(x => x.EI == e.EventoId)?.No ?? "" }).ToList();
			});
		});
		Api.Post<EmitirBolaoDezenaReq, EmitirBolaoDezenaResp>("api/v1/root/aposta/emitir/BolaoDezena", (q, c) =>
		{
			var b = c.S.D.BolaoDezenas.FirstOrDefault(x => x.Bi == q.BolaoDezenaId) ?? throw new ApiErro(404, "Bolão de dezena não localizado");
			if (b.St != BolaoDezena.ENStatus.Aberto) throw new ApiErro(400, "Bolão de dezena fechado");
			var r = c.S.Uma<EmitirBolaoDezenaResp>(q, c, q.Selecao, Texto(q.Selecao), i => (i.BolaoDezenaId, i.BolaoDezenaTitulo, i.BolaoDezenaDataSorteio, i.VlPremioMaximo) = (b.Bi, b.Tit, b.Sor, b.VlP));
			r.VlPremio = b.VlP;
			return r;
		});
		Api.Post<EmitirRifaReq, EmitirRifaResp>("api/v1/root/aposta/emitir/rifa", (q, c) =>
		{
			var rf = c.S.D.Rifas.FirstOrDefault(x => x.Ri == q.RifaId) ?? throw new ApiErro(404, "Rifa não localizada");
			if (rf.St != Rifa.ENStatus.Aberto) throw new ApiErro(400, "Rifa fechada");
			// Numbers already sold go back in SelecaoAjustada, and no bet is made.
			var usados = c.S.Apostas.Where(a => a.Info.RifaId == rf.Ri && a.Info.Status != Aposta.ENStatus.Cancelada).SelectMany(a => a.Numeros).ToHashSet();
			var vendidos = q.Selecao.Where(usados.Contains).ToList();
			if (vendidos.Count > 0) return new EmitirRifaResp { SelecaoAjustada = vendidos, MensagemServidor = "Números já vendidos: " + Texto(vendidos), Numeros = new(), RetornoProcessamento = new() };
			// Rifa do Milhão sends only how many shares (QtJogo): free numbers are picked for them.
			var sel = q.Selecao.Count > 0 ? q.Selecao : Endpoints.Livres(c.S, rf.Ri, q.QtJogo);
			var r = c.S.Uma<EmitirRifaResp>(q, c, sel, Texto(sel), i => (i.RifaId, i.RifaTitulo, i.RifaDataSorteio, i.VlPremioMaximo) = (rf.Ri, rf.Tit, rf.Sor, rf.Prs?.FirstOrDefault()?.Vl ?? i.VlPremioMaximo));
			r.SelecaoAjustada = new();
			r.Numeros = sel.Select(s => new KeyValuePair<string, decimal>(s, rf.VlB)).ToList();
			return r;
		});

		// A kept bet handed back as it was sent, to be emitted again.
		Api.Post<RecuperarApostaReq, RecuperarApostaResp>("api/v1/root/aposta/recuperar", (q, c) =>
		{
			var regs = c.S.Apostas.Where(a => (q.Localizador != 0 && a.Info.Localizador == q.Localizador) || (q.Localizador == 0 && !string.IsNullOrEmpty(q.Referencia) && a.Info.Referencia == q.Referencia))
				.Where(a => (q.TipoApostaId == 0 || (int)a.Info.TipoApostaId == q.TipoApostaId) && (q.AgenteId == 0 || a.Info.AgenteId == q.AgenteId)).ToList();
			// None found is an empty answer: the app also asks this to learn whether a reference is in use.
			if (regs.Count == 0) return new RecuperarApostaResp { Detalhes = new() };
			var ultima = regs.Last();
			var d = new RecuperarApostaRespDetalhe { TipoApostaId = ultima.Info.TipoApostaId };
			var p = typeof(RecuperarApostaRespDetalhe).GetProperties().First(x => x.PropertyType == ultima.Req.GetType());
			p.SetValue(d, JsonConvert.DeserializeObject(JsonConvert.SerializeObject(ultima.Req), ultima.Req.GetType()));
			return new RecuperarApostaResp { Detalhes = new() { d } };
		});
	}
}
