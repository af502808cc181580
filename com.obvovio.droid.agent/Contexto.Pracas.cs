/*
 * Keeps the in-memory draw and raffle data of the shared context current and answers which draw
 * places and bet types the logged-in agent or supervisor may use. RefreshLocalExtracoes drops
 * closed or non-open draws from each game list and tells whichever emission screen is open to
 * redraw. The place-id helpers read the same agency configuration (AuthResp) and the agent's zoo
 * table, returning a yes/no answer, an id list, or an "In ( ... )" condition text. Push messages,
 * cache clearing and raffle downloads all pass through here, with UI work sent to the main
 * activity's thread.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Widget;

namespace com.obvovio.droid.agent
{
    public partial class Contexto
    {
        /// <summary>
        /// Each game list is filtered in place and then its open screen, reached through that
        /// screen class's static current instance, is asked to redraw; the null checks skip screens
        /// that are not open or whose adapter is not built yet. Any draw with St other than 0 is
        /// removed whatever its time.
        /// </summary>
        public void RefreshLocalExtracoes()
        {
            // The general list closes at DL itself, with no per-draw offset and no screen refresh.
            Extracoes.RemoveAll(x => x.DL < DateTime.Now || x.St != 0);
            int qtd5 = ExtracoesSuper5x.Count;
            // A draw closes O minutes before DL: with DL 20:00 and O 15 the cutoff is 19:45, so at
            // 19:46 it is removed. The same rule is used for every list below except the zoo one.
            ExtracoesSuper5x.RemoveAll(x => x.DL.AddMinutes(x.O * -1) < DateTime.Now || x.St != 0);
            if (EmitirSuper5Act.Currentx != null && EmitirSuper5Act.Currentx.ExtracoesAdp != null)
                EmitirSuper5Act.Currentx.ExtracoesAdp.NotifyDataSetChanged();
            int qtd6 = ExtracoesSuper6x.Count;
            ExtracoesSuper6x.RemoveAll(x => x.DL.AddMinutes(x.O * -1) < DateTime.Now || x.St != 0);
            if (EmitirSuper6Act.Currentx != null && EmitirSuper6Act.Currentx.ExtracoesAdp != null)
                EmitirSuper6Act.Currentx.ExtracoesAdp.NotifyDataSetChanged();
            int qtdJB = ExtracoesZoox.Count;
            // The zoo list gets extra grace: now is moved back by the tolerance, so with DL 20:00,
            // O 15 and a tolerance of 5 the draw stays until 19:50 instead of 19:45.
            ExtracoesZoox.RemoveAll(x => x.DL.AddMinutes(x.O * -1) < DateTime.Now.AddMinutes(-1 * ToleranciaExtracaoMinutosx()) || x.St != 0);
            // The zoo screen uses its own adapter refresh instead of NotifyDataSetChanged.
            if (EmitirZooAct.Current != null && EmitirZooAct.Current.adpextracoes != null)
                EmitirZooAct.Current.adpextracoes.RefreshExtracoes();
            int qtdke = ExtracoesKeno.Count;
            ExtracoesKeno.RemoveAll(x => x.DL.AddMinutes(x.O * -1) < DateTime.Now || x.St != 0);
            if (EmitirKenoAct.Currentx != null && EmitirKenoAct.Currentx.ExtracoesAdp != null)
                EmitirKenoAct.Currentx.ExtracoesAdp.NotifyDataSetChanged();
            int qtdqs = ExtracoesQuinaSorte.Count;
            ExtracoesQuinaSorte.RemoveAll(x => x.DL.AddMinutes(x.O * -1) < DateTime.Now || x.St != 0);
            if (EmitirQuinaSorteAct.Currentx != null && EmitirQuinaSorteAct.Currentx.ExtracoesAdp != null)
                EmitirQuinaSorteAct.Currentx.ExtracoesAdp.NotifyDataSetChanged();
            int qtdss = ExtracoesSenaSorte.Count;
            ExtracoesSenaSorte.RemoveAll(x => x.DL.AddMinutes(x.O * -1) < DateTime.Now || x.St != 0);
            if (EmitirSenaSorteAct.Currentx != null && EmitirSenaSorteAct.Currentx.ExtracoesAdp != null)
                EmitirSenaSorteAct.Currentx.ExtracoesAdp.NotifyDataSetChanged();
            int qtdtc = ExtracoesTimeCerto.Count;
            ExtracoesTimeCerto.RemoveAll(x => x.DL.AddMinutes(x.O * -1) < DateTime.Now || x.St != 0);
            if (EmitirTimeCertoAct.Currentx != null && EmitirTimeCertoAct.Currentx.ExtracoesAdp != null)
                EmitirTimeCertoAct.Currentx.ExtracoesAdp.NotifyDataSetChanged();
            int qtdbn = ExtracoesBolaoDralero.Count;
            ExtracoesBolaoDralero.RemoveAll(x => x.DL.AddMinutes(x.O * -1) < DateTime.Now || x.St != 0);
            if (EmitirBolaoDraleroAct.Currentx != null && EmitirBolaoDraleroAct.Currentx.ExtracoesAdp != null)
                EmitirBolaoDraleroAct.Currentx.ExtracoesAdp.NotifyDataSetChanged();
            int qtdlt = ExtracoesLotinhax.Count;
            ExtracoesLotinhax.RemoveAll(x => x.DL.AddMinutes(x.O * -1) < DateTime.Now || x.St != 0);
            if (EmitirLotinhaAct.Currentx != null && EmitirLotinhaAct.Currentx.ExtracoesAdp != null)
                EmitirLotinhaAct.Currentx.ExtracoesAdp.NotifyDataSetChanged();
            int qtdsr = ExtracoesSuperRifa.Count;
            ExtracoesSuperRifa.RemoveAll(x => x.DL.AddMinutes(x.O * -1) < DateTime.Now || x.St != 0);
            if (EmitirSuperRifaAct.Currentx != null && EmitirSuperRifaAct.Currentx.ExtracoesAdp != null)
                EmitirSuperRifaAct.Currentx.ExtracoesAdp.NotifyDataSetChanged();
            int qtdldv = ExtracoesLotinhaZenvivik.Count;
            ExtracoesLotinhaZenvivik.RemoveAll(x => x.DL.AddMinutes(x.O * -1) < DateTime.Now || x.St != 0);
            if (EmitirLotinhaZenvivikAct.Currentx != null && EmitirLotinhaZenvivikAct.Currentx.ExtracoesAdp != null)
                EmitirLotinhaZenvivikAct.Currentx.ExtracoesAdp.NotifyDataSetChanged();
            int qtdbi = ExtracoesBingo.Count;
            ExtracoesBingo.RemoveAll(x => x.DL.AddMinutes(x.O * -1) < DateTime.Now || x.St != 0);
            if (EmitirBingoAct.Currentx != null && EmitirBingoAct.Currentx.ExtracoesAdp != null)
                EmitirBingoAct.Currentx.ExtracoesAdp.NotifyDataSetChanged();
            int qtdsm = ExtracoesSuperMania.Count;
            ExtracoesSuperMania.RemoveAll(x => x.DL.AddMinutes(x.O * -1) < DateTime.Now || x.St != 0);
            if (EmitirSuperManiaAct.Currentx != null && EmitirSuperManiaAct.Currentx.ExtracoesAdp != null)
                EmitirSuperManiaAct.Currentx.ExtracoesAdp.NotifyDataSetChanged();
        }

        /// <summary>
        /// Returns true as soon as p matches one of the agency's configured place ids, a zoo table
        /// place, or one of the fixed ids 21, 23 and 47. The checks run in order inside one try, so
        /// if an earlier configuration object is null the exception ends the search and the result
        /// is false, even for a fixed id.
        /// </summary>
        public bool PracaExtracaoIdValida(int p)
        {
            try
            {
                // No "greater than zero" filter is applied here, unlike PracaExtracaoIdList, so a
                // configuration whose id is 0 matches p = 0.
                if (p == this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoQuininha.PracaExtracaoId)
                {
                    return true;
                }
                if (p == this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoSeninha.PracaExtracaoId)
                {
                    return true;
                }
                // Zoo places come from the logged-in agent's table, not from the agency
                // configuration.
                if (PadraoAgenteLogado.TabelaZoo.PracasExtracao.Contains(p))
                {
                    return true;
                }
                if (p == this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoKeno.PracaExtracaoId)
                {
                    return true;
                }
                if (p == this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoQuinaSorte.PracaExtracaoId)
                {
                    return true;
                }
                if (p == this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoSenaSorte.PracaExtracaoId)
                {
                    return true;
                }
                if (p == this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoTimeCerto.PracaExtracaoId)
                {
                    return true;
                }
                if (p == 21)
                {
                    return true;
                }
                if (p == 23)
                {
                    return true;
                }
                if (p == this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoSuperRifa.PracaExtracaoId)
                {
                    return true;
                }
                if (p == this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoLotinhaZenvivik.PracaExtracaoId)
                {
                    return true;
                }
                if (p == this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoBingo.PracaExtracaoId)
                {
                    return true;
                }
                if (p == 47)
                {
                    return true;
                }
            }
            catch (Exception ex)
            {
                // Any failure falls through to the false return below.
                Utils.Nada(ex);
            }
            return false;
        }

        /// <summary>
        /// The four rifa filters pick zoo draws whose Tg contains a marker, compared in lower case
        /// so "#RFDZ#" also matches. Each returns a new list, so later removals from ExtracoesZoox
        /// do not change a list already returned; a null Tg throws.
        /// </summary>
        public List<ExtracaoWorkForceAux> ExtracoesRifaDezena()
        {
            return ExtracoesZoox.Where(x => x.Tg.ToLower().IndexOf("#rfdz#") >= 0).ToList();
        }

        public List<ExtracaoWorkForceAux> ExtracoesRifaGrupo()
        {
            return ExtracoesZoox.Where(x => x.Tg.ToLower().IndexOf("#rfdg#") >= 0).ToList();
        }

        public List<ExtracaoWorkForceAux> ExtracoesRifaCentena()
        {
            return ExtracoesZoox.Where(x => x.Tg.ToLower().IndexOf("#rfce#") >= 0).ToList();
        }

        public List<ExtracaoWorkForceAux> ExtracoesRifaMilhar()
        {
            return ExtracoesZoox.Where(x => x.Tg.ToLower().IndexOf("#rfmi#") >= 0).ToList();
        }

        /// <summary>
        /// Builds the place ids in a fixed order: the agent's zoo places, then each configured
        /// agency place whose id is above 0, then 21, 23 and 47. Duplicates are kept. If reading
        /// the configuration throws, the ids gathered so far are returned.
        /// </summary>
        public List<int> PracaExtracaoIdList()
        {
            List<int> lideretorno = new List<int>();
            try
            {
                foreach (int v in this.PadraoAgenteLogado.TabelaZoo.PracasExtracao)
                {
                    lideretorno.Add(v);
                }
                if (this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoSeninha.PracaExtracaoId > 0)
                {
                    lideretorno.Add(this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoSeninha.PracaExtracaoId);
                }
                if (this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoQuininha.PracaExtracaoId > 0)
                {
                    lideretorno.Add(this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoQuininha.PracaExtracaoId);
                }
                if (this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoKeno.PracaExtracaoId > 0)
                {
                    lideretorno.Add(this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoKeno.PracaExtracaoId);
                }
                if (this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoQuinaSorte.PracaExtracaoId > 0)
                {
                    lideretorno.Add(this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoQuinaSorte.PracaExtracaoId);
                }
                if (this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoSenaSorte.PracaExtracaoId > 0)
                {
                    lideretorno.Add(this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoSenaSorte.PracaExtracaoId);
                }
                if (this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoTimeCerto.PracaExtracaoId > 0)
                {
                    lideretorno.Add(this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoTimeCerto.PracaExtracaoId);
                }
                if (this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoSuperRifa.PracaExtracaoId > 0)
                {
                    lideretorno.Add(this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoSuperRifa.PracaExtracaoId);
                }
                if (this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoLotinhaZenvivik.PracaExtracaoId > 0)
                {
                    lideretorno.Add(this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoLotinhaZenvivik.PracaExtracaoId);
                }
                if (this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoBingo.PracaExtracaoId > 0)
                {
                    lideretorno.Add(this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoBingo.PracaExtracaoId);
                }
                // These three ids are always appended when nothing above has thrown.
                lideretorno.Add(21);
                lideretorno.Add(23);
                lideretorno.Add(47);
            }
            catch (Exception ex)
            {
                Utils.Nada(ex);
            }
            return lideretorno;
        }

        /// <summary>
        /// Produces a text condition of the form "campo In ( id , id , ... )" with the configured
        /// agency ids, the fixed ids 21, 23 and 47, and the agent's zoo places last. Configured ids
        /// are written even when 0. On any exception the result is the empty string.
        /// </summary>
        public string PracaExtracaoIdIn(string campo)
        {
            string cond = "";
            try
            {
                string lsExtracoesZoox = "";
                foreach (int v in this.PadraoAgenteLogado.TabelaZoo.PracasExtracao)
                {
                    // Joins the zoo ids with " , ": for zoo places 3 and 5 this gives "3 , 5".
                    lsExtracoesZoox += ((lsExtracoesZoox == "") ? "" : " , ") + v.ToString();
                }
                if (lsExtracoesZoox != "")
                {
                    // A leading separator is added only when there is at least one zoo id, so with
                    // none the list ends right after the SenaSorte id and no dangling comma
                    // appears; with 3 and 5 it becomes " , 3 , 5".
                    lsExtracoesZoox = " , " + lsExtracoesZoox;
                }
                cond = campo + " In ( " + this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoSeninha.PracaExtracaoId.ToString() + " , " + 
                    this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoQuininha.PracaExtracaoId.ToString()
                    + " , " + this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoKeno.PracaExtracaoId.ToString()
                    + " , " + this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoQuinaSorte.PracaExtracaoId.ToString()
                    + " , " + this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoTimeCerto.PracaExtracaoId.ToString()
                    + " , " + 21.ToString()
                    + " , " + 23.ToString()
                    + " , " + 47.ToString()
                    + " , " + this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoSuperRifa.PracaExtracaoId.ToString()
                    + " , " + this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoLotinhaZenvivik.PracaExtracaoId.ToString()
                    + " , " + this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoBingo.PracaExtracaoId.ToString()
                    + " , " + this.AuthResp.ConfigsAgente.Agencia.PracaExtracaoSenaSorte.PracaExtracaoId.ToString()
                    + " " + lsExtracoesZoox + " )";
            }
            catch (Exception ex)
            {
                Utils.Nada(ex);
            }
            return cond;
        }

        /// <summary>
        /// True when any raffle place of the agency has this id; a missing configuration is caught
        /// and gives false.
        /// </summary>
        public bool PracaRifaIdValida(int p)
        {
            try
            {
                return AuthResp.ConfigsAgente.Agencia.PracasRifa.FirstOrDefault(x => x.PracaRifaId == p) != null;
            }
            catch (Exception ex)
            {
                Utils.Nada(ex);
            }
            return false;
        }

        /// <summary>
        /// Copies the raffle place ids in configuration order; on an exception the ids read so far
        /// are returned.
        /// </summary>
        public List<int> PracaRifaIdList()
        {
            List<int> ret = new List<int>();
            try
            {
                foreach (BelroVan.Pcl.Dto.PracaRifaAgenciaWorkForce pr in AuthResp.ConfigsAgente.Agencia.PracasRifa)
                    ret.Add(pr.PracaRifaId);
            }
            catch (Exception ex)
            {
                Utils.Nada(ex);
            }
            return ret;
        }

        /// <summary>
        /// Builds "campo In ( -1 , id , ... )". Starting from -1 keeps the list non-empty: with no
        /// raffle places the result is "campo In ( -1 )", and with ids 4 and 9 it is "campo In ( -1
        /// , 4 , 9 )".
        /// </summary>
        public string PracaRifaIdIn(string campo)
        {
            string cond = "-1";
            try
            {
                foreach (BelroVan.Pcl.Dto.PracaRifaAgenciaWorkForce pr in AuthResp.ConfigsAgente.Agencia.PracasRifa)
                    cond += " , " + pr.PracaRifaId.ToString();
                cond = campo + " In ( " + cond + " )";
            }
            catch (Exception ex)
            {
                // If the loop throws, cond still holds the bare id text starting with "-1" and
                // lacks the campo prefix.
                Utils.Nada(ex);
            }
            return cond;
        }

        /// <summary>
        /// Lists the bet types the current user may sell, in a fixed order. Nothing is returned
        /// unless an agent with loaded settings or a supervisor is present. A supervisor gets every
        /// type checked with "||" without reading the agent's settings, because the short-circuit
        /// skips them.
        /// </summary>
        public List<BelroVan.Pcl.Dto.TipoAposta.ENTipo> GetTiposAposta()
        {
            List<BelroVan.Pcl.Dto.TipoAposta.ENTipo> ret = new List<BelroVan.Pcl.Dto.TipoAposta.ENTipo>();
            if ((HasAgente && this.PadraoAgenteLogado != null) || Ctx.HasSupervisor)
            {
                if (Ctx.HasSupervisor || PadraoAgenteLogado.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.AE);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.PermitidoAV)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.AV);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaSeninha.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.S6);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaQuininha.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.S5);
                // This check uses "&&": JB is added only for an agent whose zoo table allows it,
                // so a supervisor alone does not get it.
                if (Ctx.HasAgente && PadraoAgenteLogado.TabelaZoo.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.JB);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.PermitidoRifa)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.RF);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.PermitidoBolao)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.BO);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.PermitidoBD)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.BD);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaKeno.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.KE);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaQuinaSorte.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.QS);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaSenaSorte.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.SS);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaTimeCerto.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.TC);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaBolaoDralero.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.BN);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaRifaDezena.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.RD);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaLotinha.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.LT);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaRifaGrupo.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.RG);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaRifaCentena.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.RC);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaRifaMilhar.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.RM);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaSuperRifa.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.SR);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaLotinhaZenvivik.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.LD);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaBingo.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.BI);
                if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaSuperMania.Permitido)
                    ret.Add(BelroVan.Pcl.Dto.TipoAposta.ENTipo.SM);
            }
            return ret;
        }

        /// <summary>
        /// Returns the draw types whose flag the caller set and the user may use; all flags default
        /// to false, so a call with no arguments returns an empty list. Order of the result follows
        /// the order of the checks, not the order of the arguments.
        /// </summary>
        public List<BelroVan.Pcl.Dto.Extracao.ENTipo> GetTiposExtracao(bool S6 = false, bool S5 = false,
            bool JB = false, bool KE = false, bool QS = false, bool SS = false,
            bool TC = false, bool BN = false, bool LT = false, bool SR = false, bool LD = false, bool BI = false, bool SM = false)

        {
            List<BelroVan.Pcl.Dto.Extracao.ENTipo> ret = new List<BelroVan.Pcl.Dto.Extracao.ENTipo>();
            if ((HasAgente && this.PadraoAgenteLogado != null) || Ctx.HasSupervisor)
            {
                if (S6)
                {
                    if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaSeninha.Permitido)
                        ret.Add(BelroVan.Pcl.Dto.Extracao.ENTipo.S6);
                }
                if (S5)
                {
                    if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaQuininha.Permitido)
                        ret.Add(BelroVan.Pcl.Dto.Extracao.ENTipo.S5);
                }
                if (JB)
                {
                    // Here a supervisor does get JB, unlike in GetTiposAposta.
                    if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaZoo.Permitido)
                        ret.Add(BelroVan.Pcl.Dto.Extracao.ENTipo.JB);
                }
                if (KE)
                {
                    if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaKeno.Permitido)
                        ret.Add(BelroVan.Pcl.Dto.Extracao.ENTipo.KE);
                }
                if (QS)
                {
                    if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaQuinaSorte.Permitido)
                        ret.Add(BelroVan.Pcl.Dto.Extracao.ENTipo.QS);
                }
                if (SS)
                {
                    if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaSenaSorte.Permitido)
                        ret.Add(BelroVan.Pcl.Dto.Extracao.ENTipo.SS);
                }
                if (TC)
                {
                    if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaTimeCerto.Permitido)
                        ret.Add(BelroVan.Pcl.Dto.Extracao.ENTipo.TC);
                }
                if (BN)
                {
                    if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaBolaoDralero.Permitido)
                        ret.Add(BelroVan.Pcl.Dto.Extracao.ENTipo.BN);
                }
                if (LT)
                {
                    if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaLotinha.Permitido)
                        ret.Add(BelroVan.Pcl.Dto.Extracao.ENTipo.LT);
                }
                if (SR)
                {
                    if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaSuperRifa.Permitido)
                        ret.Add(BelroVan.Pcl.Dto.Extracao.ENTipo.SR);
                }
                if (LD)
                {
                    if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaLotinhaZenvivik.Permitido)
                        ret.Add(BelroVan.Pcl.Dto.Extracao.ENTipo.LD);
                }
                if (BI)
                {
                    if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaBingo.Permitido)
                        ret.Add(BelroVan.Pcl.Dto.Extracao.ENTipo.BI);
                }
                if (SM)
                {
                    if (Ctx.HasSupervisor || PadraoAgenteLogado.TabelaSuperMania.Permitido)
                        ret.Add(BelroVan.Pcl.Dto.Extracao.ENTipo.SM);
                }
            }
            return ret;
        }

        /// <summary>
        /// Clears the cache directory and, when close is true, shuts the app down from the main
        /// activity's thread.
        /// </summary>
        public void ClearCachex(bool close)
        {
            // The toast is shown only on debug stations.
            if (Utils.ISDebugEstacao())
                GToast.Show("vai exec clear cazche", false, ToastLength.Long);

            com.obvovio.droid.agent.Utils.ClearCacheDirectory();
            if (close)
            {
                // Activities are closed before Finalizar runs, both on the UI thread, since
                // Android views must be touched from that thread.
                MainActivity.RunOnUiThread(() =>
                {
                    Utils.CloseAllActivities(MainActivity);
                    Finalizar();
                });
            }
        }

        /// <summary>
        /// Handles a push message on the main activity's thread. CustomData is first tried as a
        /// structured GMsg; if that gives nothing, the plain message body is shown in a dialog with
        /// the header as its title.
        /// </summary>
        public void ProcessarNotificacaoPush(Pushwoosh.Notification.PushMessage message, bool startup)
        {
            MainActivity.RunOnUiThread(() =>
            {
                try
                {
                    // Null header, body and custom data are replaced by "" so the steps below
                    // never see null.
                    String titulo = (message.Header == null) ? "" : message.Header;
                    String obs = (message.Message == null) ? "" : message.Message;
                    String msg = (message.CustomData == null) ? "" : message.CustomData;
                    String infg = obs + " cd:" + msg + " h:" + titulo;
                    BelroVan.Pcl.Dto.GMsg gm = TryGetGMsg(msg);
                    if (gm != null)
                    {
                        // The structured message is handled with the push header as its title.
                        ProcessarGMsgW(gm, titulo);
                    }
                    else
                    {
                        GDialog.ShowMessage(obs, titulo, "OK");
                    }
                }
                catch (System.Exception ex)
                {
                    // A failure is both shown to the user and sent through the logger.
                    GDialog.ShowErrorx(ex, "Erro Notificação: (1)", "", false);
                    this.Logger.Enviarx("Erro Notificação: (1) " + ex.Message, "");
                }
            });
        }

        /// <summary>
        /// Turns push custom data into a GMsg, or returns null. Data is parsed only when it
        /// contains both "tipo" and "msg" in any case, which skips plain text cheaply.
        /// </summary>
        public static BelroVan.Pcl.Dto.GMsg TryGetGMsg(String c)
        {
            BelroVan.Pcl.Dto.GMsg gm = null;
            try
            {
                if (c != null && c.Length > 0 && c.ToLower().IndexOf("tipo") >= 0 && c.ToLower().IndexOf("msg") >= 0)
                {
                    // The data is deserialized twice: first as a string, then that string as a
                    // GMsg, so the custom data is expected to be a serialized string that holds
                    // the serialized message.
                    gm = Utils.DeserializeFromString<BelroVan.Pcl.Dto.GMsg>(Utils.DeserializeFromString<string>(c));
                }
            }
            catch (Exception ex)
            {
                Utils.Nada(ex);
                // Parse failures are reported with a short toast and still return null, so the
                // caller falls back to a plain dialog.
                GToast.Show("erro cv gmsg " + ex.Message, true, ToastLength.Short);
            }
            return gm;
        }

        /// <summary>
        /// Removes in place every raffle whose SorL is already in the past; errors are logged, not
        /// thrown.
        /// </summary>
        public void DeletarRifasVencidas()
        {
            try
            {
                Rifas.RemoveAll(x => x.SorL < DateTime.Now);
            }
            catch (Exception ex)
            {
                this.Logger.Enviarx(ex, "Erro Del Rifa Vencida " + ex.Message, "");
            }
        }

        /// <summary>
        /// Downloads raffles when forced or when the cache is at least ValidadeCacheRifa minutes
        /// old. With a validity of 30, a load 31 minutes ago gives 31 &lt; 30 false, so the
        /// download runs; a load 10 minutes ago skips it. The negated test also downloads whenever
        /// the validity is 0 or negative.
        /// </summary>
        public void AvaliarDownLoadRifas(bool ampulheta, bool forcado = false, bool usatstamp = true)
        {
            try
            {
                if (forcado || !(DateTime.Now.Subtract(CacheRifaLastLoad).TotalMinutes < this.AuthResp.ConfigsComum.ValidadeCacheRifa))
                {
                    // The ampulheta and timestamp flags are passed through to the download with a
                    // fixed first argument of 0.
                    DownLoadRifas(0, ampulheta, usatstamp);
                }
            }
            catch (Exception ex)
            {
                // Errors here are shown in a dialog rather than logged.
                GDialog.ShowErrorx(ex, "Downloading Rifas", "", false);
            }
        }
    }
}
