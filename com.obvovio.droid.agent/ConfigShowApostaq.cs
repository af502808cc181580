/*
 * Holds on/off flags that choose which optional items get shown; only ShowId is on by default.
 */
using BelroVan.Pcl;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	public class ConfigShowApostaq
	{
		public bool ShowLocalizador;
		public bool ShowComissao;
		public bool ShowOdds;

		public bool ShowZooz;

		public bool ShowLancamentosTesouraria;

		public bool ShowCompeticoes;

		public bool ShowEventosBolao;

		public bool ShowId = true;
		public ConfigShowApostaq()
		{
			
		}
		/// <summary>
		/// Every argument is optional, so ConfigShowApostaq(loc: true) turns on the id and the
		/// locator and leaves every other flag off.
		/// </summary>
		public ConfigShowApostaq(
			bool id = true, 
			bool loc = false, bool comi = false, bool odds = false,
			bool zoo = false, bool lcttes = false, bool compets = false, bool detbolao = false)
		{
			ShowId = id;
			ShowLocalizador = loc;
			ShowComissao = comi;
			ShowOdds = odds;
			ShowZooz = zoo;
			ShowLancamentosTesouraria = lcttes;
			ShowCompeticoes = compets;
			ShowEventosBolao = detbolao;
		}
	}
}
