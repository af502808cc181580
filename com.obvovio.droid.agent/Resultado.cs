using System;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// Opens the results screen that fits a product: its own screen for the raffles, the pools,
	/// the animal game and the sports bets, the draws' screen for the other lotteries.
	/// </summary>
	public static class Resultado
	{
		public static void ConsultarResultadosGeral(GActivity act, TipoAposta.ENTipo tipo)
		{
			Type t;
			switch (tipo)
			{
				case TipoAposta.ENTipo.RM: t = typeof(ConsultaResultadosRifaMilharAct); break;
				case TipoAposta.ENTipo.RC: t = typeof(ConsultaResultadosRifaCentenaAct); break;
				case TipoAposta.ENTipo.RD: t = typeof(ConsultaResultadosRifaDezenaAct); break;
				case TipoAposta.ENTipo.RG: t = typeof(ConsultaResultadosRifaGrupoAct); break;
				case TipoAposta.ENTipo.RF: t = typeof(ConsultaResultadosRifaAct); break;
				case TipoAposta.ENTipo.BD: t = typeof(ConsultaResultadosBolaoDezenaAct); break;
				case TipoAposta.ENTipo.BO: t = typeof(ConsultaResultadosBolaoAct); break;
				case TipoAposta.ENTipo.JB: t = typeof(ConsultaResultadosZooAct); break;
				case TipoAposta.ENTipo.AE:
				case TipoAposta.ENTipo.AV: t = typeof(ConsultaResultadosRalroZaAct); break;
				default: t = typeof(ConsultaResultadosExtracaoAct); break;
			}
			Utils.ShowActivity(act, t);
		}
	}
}
