using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	public partial class Contexto
	{
		/// <summary>
		/// Minutes a zoo draw stays on sale past its cutoff, from the agency's internal tag TOLEXT
		/// (as GRPRIFA gives the raffle group); 0 without an agent or tag.
		/// </summary>
		public int ToleranciaExtracaoMinutosx()
		{
			if (!HasAgente) return 0;
			return BelroVan.Pcl.Dto.Utils.GetTagValue(AuthResp.ConfigsAgente.Agencia.TagInterno ?? "", "TOLEXT", "0").ToInt();
		}

		/// <summary>
		/// Downloads the numbers the agency group has already sold in the raffle products, keeps
		/// them (RetRifaJBNumero, saved) with the load time, refreshes the open raffle screens and
		/// hands them to acaopos on the UI thread.
		/// </summary>
		public void DownloadRifaJBNumeros(Action<RifaJBNumeroWorkForce> acaopos)
		{
			ThreadPool.QueueUserWorkItem(async x =>
			{
				try
				{
					if (TopActivity != null) TopActivity.ShowProgressDialog("Carregando Números Indisponíveis", true);
					var req = new RifaJBNumeroWorkForceReq();
					req.GrupoRifa = GrupoRifa;
					var qr = await Ctx.RestClient.Post<RifaJBNumeroWorkForceReq, RifaJBNumeroWorkForce>("api/v1/root/RifaJB/workforce/numeros", req);
					if (qr.Faixas == null) qr.Faixas = new List<RifaJBNumeroWorkForceFaixa>();
					if (TopActivity != null) TopActivity.HideProgressDialog();
					MainActivity.RunOnUiThread(() =>
					{
						RetRifaJBNumero = qr;
						LastLoadRifaJBNumero = DateTime.Now;
						if (EmitirRifaGrupoAct.Currentx != null && EmitirRifaGrupoAct.Currentx.GruposAdp != null) EmitirRifaGrupoAct.Currentx.GruposAdp.RefreshNumeros(true);
						if (EmitirRifaDezenaAct.Currentx != null && EmitirRifaDezenaAct.Currentx.DezenasAdp != null) EmitirRifaDezenaAct.Currentx.DezenasAdp.RefreshNumeros(true);
						if (EmitirRifaCentenaAct.Currentx != null && EmitirRifaCentenaAct.Currentx.CentenasAdp != null) EmitirRifaCentenaAct.Currentx.CentenasAdp.RefreshNumeros(true);
						if (EmitirRifaMilharAct.Currentx != null && EmitirRifaMilharAct.Currentx.MilharesAdp != null) EmitirRifaMilharAct.Currentx.MilharesAdp.RefreshNumeros(true);
						acaopos?.Invoke(qr);
					});
				}
				catch (Exception ex)
				{
					MainActivity.RunOnUiThread(() =>
					{
						if (TopActivity != null) TopActivity.HideProgressDialog();
						GDialog.ShowErrorx(ex, "Erro Buscando Números Indisponíveis");
					});
				}
			});
		}

		/// <summary>
		/// Numbers of the product already taken in the draw, from the agency group's stored ranges.
		/// Outside an agency group nothing is taken.
		/// </summary>
		public List<int> GetRifaJBNumerosIndisponiveis(TipoAposta.ENTipo tipoAposta, long extracaoId)
		{
			var r = new List<int>();
			if (!this.isGrupoRifaAgencia) return r;
			foreach (var f in RetRifaJBNumero.Faixas.Where(x => x.T == tipoAposta && x.EI == extracaoId))
			{
				for (int i = f.I; i <= f.F; i++) r.Add(i);
			}
			return r;
		}

		/// <summary>
		/// False when any of the numbers is already taken in any of the draws.
		/// </summary>
		public bool ValidarNumerosDisponiveisEmTodasAsExtracoes(TipoAposta.ENTipo tipoAposta, List<ExtracaoWorkForceAux> extracoes, List<int> numeros)
		{
			return !extracoes.Any(e => GetRifaJBNumerosIndisponiveis(tipoAposta, e.EI).Intersect(numeros).Any());
		}

		/// <summary>
		/// True when every draw pays down to the last position of c ("1", "1a5", "1a7"...), that is
		/// has at least that many positions (Qtc).
		/// </summary>
		public bool ValidarCorridaDisponivelEmTodasAsExtracoes(List<ExtracaoWorkForceAux> extracoes, string c)
		{
			var ultima = Convert.ToInt32(c.Split('a').Last());
			return extracoes.All(e => ultima <= e.Qtc);
		}
	}
}
