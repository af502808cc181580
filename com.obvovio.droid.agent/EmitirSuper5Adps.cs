/*
 * Each adapter constructor builds its own delegate set through Tela. It passes that set to the
 * shared number-game base adapter, together with fixed numbers, the draw list getter or the tier
 * table. The set carries only the selection delegates.
 */
using System;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// The Super 5 screen's adapters: the shared number-game adapters bound to EmitirSuper5Act.Currentx
	/// and its bet.
	/// </summary>
	static class EmitirSuper5Adps
	{
		public static EmitirLoteriaTela Tela()
		{
			// Currentx is read only once here. The delegates therefore stay bound to the activity
			// that existed when the adapter was built, but they still read that activity's Aposta
			// on each call.
			var act = EmitirSuper5Act.Currentx;
			return new EmitirLoteriaTela
			{
				Act = act,
				Dezenasx = () => act.Aposta?.Dezenasx,
				Preferidas = () => act.Aposta?.Preferidas,
				UltimaDezena = d => act.Aposta.UltimaDezena(d),
				SelecionarDezena = d => act.Aposta.SelecionarDezena(d),
				SelecionarPreferida = d => act.Aposta.SelecionarPreferida(d),
				ContemExtracao = e => act.Aposta.ContemExtracao(e),
				SelecionarExtracao = e => act.Aposta.SelecionarExtracao(e),
				SetSurpresinhas = q => act.Aposta.SetSurpresinhas(q),
			};
		}
	}

	public class EmitirSuper5DezenasAdp : EmitirLoteriaDezenasAdp
	{
		public EmitirSuper5DezenasAdp() : base(EmitirSuper5Adps.Tela(), 1, 80) { }
	}

	public class EmitirSuper5ApostasAdp : EmitirLoteriaApostasAdp
	{
		public EmitirSuper5ApostasAdp() : base(EmitirSuper5Adps.Tela()) { }
	}

	public class EmitirSuper5ExtracoesAdp : EmitirLoteriaExtracoesAdp
	{
		public EmitirSuper5ExtracoesAdp() : base(EmitirSuper5Adps.Tela(), () => Contexto.Ctx.ExtracoesSuper5x) { }
	}

	public class EmitirSuper5SurpresinhasAdp : EmitirLoteriaSurpresinhasAdp
	{
		public EmitirSuper5SurpresinhasAdp() : base(EmitirSuper5Adps.Tela()) { }
	}

	public class EmitirSuper5FaixasAdp : EmitirLoteriaFaixasAdp<FaixaQuininha>
	{
		/// <summary>
		/// Unlike the activity captured in Tela, these lambdas read Currentx on every call.
		/// Selection goes through SelecionarFaixax, and tiers are matched by QtDezenas.
		/// </summary>
		public EmitirSuper5FaixasAdp() : base(EmitirSuper5Adps.Tela(), () => Contexto.Ctx.PadraoAgenteLogado.TabelaQuininha.Faixas, f => f.QtDezenas,
			f => EmitirSuper5Act.Currentx.Aposta.Faixa?.QtDezenas == f.QtDezenas, f => EmitirSuper5Act.Currentx.Aposta.SelecionarFaixax(f))
		{ }
	}
}
