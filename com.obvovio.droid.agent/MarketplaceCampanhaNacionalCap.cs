using System;
using System.Threading.Tasks;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// Sale of a national capitalisation campaign from the marketplace: the quantity is asked for within the
	/// campaign's limits, the sale is posted, its answer kept for a reprint and its slip printed.
	/// </summary>
	public static class MarketplaceCampanhaNacionalCap
	{
		public static void Show(GActivity act, CampanhaNacionalCap cp)
		{
			Utils.InformarNumero(async qt =>
			{
				// An empty field sells the campaign's default quantity.
				if (qt < 0) qt = cp.QtdDefault;
				try
				{
					act.ShowProgressDialog("Vendendo " + cp.Titulo, true);
					var req = new VendaCampanhaNacionalCapReq
					{
						Nsu = Guid.NewGuid().ToString("N"),
						AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId,
						ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora),
						CampanhaId = cp.CampanhaId,
						VlUnitario = cp.VlUnitario,
						QtdVenda = (int)qt,
						VlTotal = cp.VlUnitario * qt
					};
					var rs = await Contexto.Ctx.RestClient.Post<VendaCampanhaNacionalCapReq, VendaCampanhaNacionalCapResp>("api/v1/Terceiros/ncap/venda", req);
					act.HideProgressDialog();
					Contexto.Ctx.ConfigApp.Save("ultimancapresp", Utils.SerializeToString(rs), true);
					Contexto.Ctx.SaveTpUltDoc("ncap");
					await Imprimir(act, rs, false, "");
				}
				catch (Exception ex)
				{
					act.HideProgressDialog();
					GDialog.ShowErrorx(act, ex, "Venda " + cp.Titulo);
				}
			}, act, cp.Titulo + " - Quantidade", cp.QtdDefault, cp.QtdMinima, cp.QtdMaxima);
		}

		public static async Task Imprimir(GActivity act, VendaCampanhaNacionalCapResp rs, bool reimprimindo, string motivo)
		{
			try
			{
				await GPrinter.Criar("").Imprimir(rs.Slip.Script, false, reimprimindo, -1, -1);
			}
			catch (Exception ex)
			{
				Utils.Nada(ex);
				GDialog.ShowOptions(act, "Erro Imprimindo", "Nacional Cap", "Repetir", async () => await Imprimir(act, rs, true, motivo), "Desistir", null);
			}
		}
	}
}
