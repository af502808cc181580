/*
 * Models one line of the current bet in memory. It extends EmitirZooDetalhe with a run-local Id, a
 * link to the line it was derived from, and the type record and limit range that drive its checks.
 * The two Criar overloads build lines from the static IdCtd counter and the logged-in agent's
 * table. When the current bet has an active source line, the first overload fills Selecao through
 * ImportarDadosDeValex and then runs the number-step check on the result. Validation runs either
 * per wizard step with toasts (ValidarStepMensagem) or over the whole line without them
 * (Validacao). ModalidadesPermitidasParaVale lists, for each source type, the destinations that
 * ImportarDadosDeValex converts to.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.ModalidadeZoo;
using Newtonsoft.Json;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// This is a bet line plus app-side state. The [JsonIgnore] members are kept out of serialized
    /// output and exist only in memory.
    /// </summary>
    public class EmitirZooDetalheAux : EmitirZooDetalhe
    {
        /// <summary>
        /// This counter is shared by all lines and feeds Id. It starts at 0 each process run and is
        /// never persisted, so Ids are unique only within one run.
        /// </summary>
        [JsonIgnore]
        public static int IdCtd = 0;
        /// <summary>
        /// Only the two Criar overloads set this, and each increments IdCtd first, so two lines
        /// built in the same run never share an Id. A derived line stores this value in its
        /// ValeOrigemIdx. GetValesAssociados and ImportarDadosDeValex both find lines by comparing
        /// against it.
        /// </summary>
        [JsonIgnore]
        public int Id = 0;
        /// <summary>
        /// This constructor leaves Id at 0 and Modalidade and FaixaZoo null. GetLabel, Validacao
        /// and ValidarStepMensagem dereference those members, so any line that will be shown or
        /// validated has to come from a Criar overload instead.
        /// </summary>
        public EmitirZooDetalheAux()
        {
   
        }

        /// <summary>
        /// 0 means the line is an original game. A positive value is the Id of the line whose
        /// numbers it was derived from.
        /// </summary>
        [JsonIgnore]
        public int ValeOrigemIdx = 0;
        /// <summary>
        /// This is the loaded type record for the line. GetLabel reads its Sigla and Nome. The
        /// destination overload of Criar picks it by matching the record's integer ModalidadeZooId
        /// against the enum value it is given.
        /// </summary>
        [JsonIgnore]
        public ModalidadeZooAux Modalidade = null;
        /// <summary>
        /// This is the limit range for the line's type, looked up in the logged-in agent's table.
        /// Criar copies its defaults into Corridas, SubSelecao and Complemento. Validacao and
        /// ValidarStepMensagem compare the line against its minimums and maximums, except for stake
        /// limits, which come from separate lookups.
        /// </summary>
        [JsonIgnore]
        public TabelaZooFaixaBaseRoot FaixaZoo = null;
        

        /// <summary>
        /// Builds a new line of type m. It is a fresh game unless the current bet has an active
        /// source line, in which case it becomes a line derived from that source and its numbers
        /// are converted and checked before it is returned.
        /// </summary>
        public static EmitirZooDetalheAux Criar(ModalidadeZooAux m)
        {
            var x = new EmitirZooDetalheAux();
            // The counter is incremented before use, so the first line created gets Id 1. An Id of
            // 0 therefore never matches ValeOrigemIdx in GetValesAssociados.
            IdCtd++;
            // The Id is taken before the import and the validation run. A creation that later
            // throws therefore still uses up a counter value, and the next successful line gets a
            // higher Id.
            x.Id = IdCtd;
            // The line keeps both the record and the enum. Modalidade serves labels, while
            // ModalidadeZooId is the member that every type switch in this class and the range
            // lookup read.
            x.Modalidade = m;
            x.ModalidadeZooId = (ModalidadeZoo.ENModalidadeZoo)m.ModalidadeZooId;
            // The limits come from the logged-in agent's table, so Contexto.Ctx.PadraoAgenteLogado
            // must be set before any line is created.
            x.FaixaZoo = Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.GetFaixa(x.ModalidadeZooId);
            // Corridas starts at the range's default position string and SubSelecao at its lowest
            // allowed size. The agent can change both later in the steps that ValidarStepMensagem
            // checks against the same range.
            x.Corridas = x.FaixaZoo.CorridasDefault;
            x.SubSelecao = x.FaixaZoo.SubSelecaoMinimo;
            x.Complemento = x.FaixaZoo.Complemento;
            // Every line built by this overload starts with AddSeco false. The destination
            // overload below does not set AddSeco at all.
            x.AddSeco = false;

            // This appends the "|VV|" marker for type _12 only when it is absent, so it is never
            // duplicated.
            if (x.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.P && x.Complemento.IndexOf("|VV|") == -1)
            {
                // Strings are immutable, so += builds a new string. The range's own Complemento
                // stays unchanged for later lines. For example, a range Complemento of "X" gives
                // this line "X|VV|", and the next P line again starts from "X".
                x.Complemento += "|VV|";
            }

            // A nonzero active index means this new line derives from an existing one. The numbers
            // are copied first and then checked as the number step would check them.
            if (EmitirZooAct.Current.Aposta.ValeAtivoIdx != 0)
            {
                // ValeOrigemIdx has to be set before ImportarDadosDeValex runs, because that
                // method finds the source by comparing each line's Id in the current bet with this
                // value.
                x.ValeOrigemIdx = EmitirZooAct.Current.Aposta.ValeAtivoIdx;
                // The import can throw on its own, when no line in the current bet has the source
                // Id or when the source and destination pair has no conversion branch. Criar does
                // not catch that exception.
                x.ImportarDadosDeValex();
                // The number-step check reads this line's SubSelecao. That is still the range
                // minimum set above, unless the import copied the source line's SubSelecao.
                var err = x.ValidarStepMensagem(EmitirZooEditarDetalhe.ENStep.GetNumeros);
                // Failures here throw rather than return. The message includes the copied
                // selection so the agent can pick another type. Note that ValidarStepMensagem has
                // already shown its own toast by this point.
                if (err != "")
                    throw new System.Exception("Falha copiando vale." + Environment.NewLine +"Escolha outra modalidade." + Environment.NewLine + err + Environment.NewLine + Utils.SerializeToString(BelroVan.Pcl.Dto.ModalidadeZoo.GetString2Selecao(x.Selecao)));
            }
                

            // A derived line's only link back to its source is ValeOrigemIdx. This method returns
            // the line and does not add it to the current bet's Detalhes.
            return x;
        }

        /// <summary>
        /// Copies origem and retypes the copy to destino, producing a standalone game. Unlike the
        /// other overload, it never reads the active source index and runs no import and no
        /// validation. It also does not change Complemento or AddSeco, so the P marker step of the
        /// other overload is not applied here.
        /// </summary>
        public static EmitirZooDetalheAux Criar(EmitirZooDetalheAux origem, BelroVan.Pcl.Dto.ModalidadeZoo.ENModalidadeZoo destino)
        {
            // The clone keeps the origin's Selecao, Corridas and SubSelecao. Only the
            // type-dependent members are reassigned below, so positions are not reset to the
            // destination's defaults.
            var x = Utils.Clone<EmitirZooDetalheAux>(origem);
            // First throws if destino is absent from LoadModalidades, so the destination must be a
            // loaded type.
            x.Modalidade = ModalidadeZooAux.LoadModalidades().First<ModalidadeZooAux>(e => e.ModalidadeZooId == (int)destino);
            // The enum and the range both follow destino. Later checks therefore apply the
            // destination's limits to numbers and positions that were chosen under the origin's
            // type.
            x.ModalidadeZooId = destino;
            x.FaixaZoo = Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.GetFaixa(destino);
            // The copy becomes an independent game, not a derived line, and gets a fresh Id.
            x.ValeOrigemIdx = 0;
            // A fresh Id keeps the copy apart from origem in the GetValesAssociados and
            // ImportarDadosDeValex lookups, whatever Id the clone happened to carry.
            IdCtd++;
            x.Id = IdCtd;
            return x;
        }

        /// <summary>
        /// Returns the lines derived directly from this one, in their Detalhes order. An empty list
        /// means there are none. A line derived from a derived line points at its own parent's Id,
        /// so it is not included here.
        /// </summary>
        public List<EmitirZooDetalheAux> GetValesAssociados()
        {
            List<EmitirZooDetalheAux> l = new List<EmitirZooDetalheAux>();
            // This collects the lines in the current bet that were derived from this one, matched
            // on ValeOrigemIdx equal to Id.
            foreach (EmitirZooDetalheAux d in EmitirZooAct.Current.Aposta.Detalhes.Where<EmitirZooDetalheAux>(x => x.ValeOrigemIdx == Id))
                l.Add(d);
            return l;
        }

        /// <summary>
        /// Returns the display label. Only IsJogo is tested, so any line with a nonzero
        /// ValeOrigemIdx, including a negative one, gets "Vale".
        /// </summary>
        public string GetLabelJogoVale()
        {
            if (IsJogo())
                return "Jogo";
            else
                return "Vale";
        }

        public bool IsJogo()
        {
            // A line is a game only when ValeOrigemIdx is exactly 0. A negative value would make
            // it neither a game nor a derived line.
            return ValeOrigemIdx == 0;
        }

        /// <summary>
        /// A line can be IsVale and IsPaiDeVale at the same time when another line was derived from
        /// it in turn.
        /// </summary>
        public bool IsVale()
        {
            return ValeOrigemIdx > 0;
        }

        /// <summary>
        /// This rescans all lines of the current bet on each call.
        /// </summary>
        public bool IsPaiDeVale()
        {
            // The whole list is built only to test whether it has any element, so the cost grows
            // with the number of lines in the current bet.
            return GetValesAssociados().Count > 0;
        }

        /// <summary>
        /// Builds a two-line label: the type's Sigla and Nome, then the selection as
        /// GetSelecao2View renders it for this type. It needs Modalidade, which only the two Criar
        /// overloads assign in this class.
        /// </summary>
        public string GetLabel()
        {
            string r = (Modalidade.Sigla + " " + Modalidade.Nome + Environment.NewLine) + ModalidadeZoo.GetSelecao2View(Selecao, ModalidadeZooId, 46, true, "");
            return r;
        }

        /// <summary>
        /// Checks whether draw ext can take this line. It returns "" when it can, or a message
        /// naming the draw's No and its DL time formatted as day/month hour:minute. Two rules run
        /// in order: first the MP tag rule, then the position-count rule.
        /// </summary>
        public string ExtracaoValidaParaAModalidade(ExtracaoWorkForce ext)
        {
            // Type _21 is allowed only on draws whose Tg tag contains "#mp#". The match ignores
            // case.
            if (this.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.MP)
            {
                if (!ext.Tg.ToLower().Contains("#mp#"))
                    return "Extração " + ext.No + " " + ext.DL.ToString("dd/MM HH:mm") + " não permite Milhar Pop";
            }


            // qtc holds the highest position this line uses. It stays 0 for an empty Corridas, and
            // such a line then passes the position-count rule for any draw.
            int qtc = 0;
            // Corridas starting with "aoC" or "aoS" carries the position count after the
            // three-letter prefix, so "aoC5" gives qtc 5. Any other form is a list of single-digit
            // positions, and the highest one wins.
            if (Corridas.StartsWith("aoC"))
                qtc = Convert.ToInt32(Corridas.Substring(3));
            else if (Corridas.StartsWith("aoS"))
                qtc = Convert.ToInt32(Corridas.Substring(3));
            else
            {
                // Both prefix branches parse the same way. A prefix followed by nothing or by
                // non-digits makes Convert.ToInt32 throw. In the digit form, for example, Corridas
                // "372" gives positions 3, 7 and 2 and qtc 7. Order does not matter, because only
                // the maximum is kept.
                foreach (char c in Corridas)
                {
                    // A '0' digit is read as position 10. For example, Corridas "150" gives
                    // positions 1, 5 and 10, so qtc is 10. Any character that is not a digit makes
                    // Convert.ToInt32 throw.
                    int n = Convert.ToInt32(c.ToString().Replace("0", "10"));
                    if (n > qtc)
                        qtc = n;
                }
            }
            // The line is rejected when it needs more positions than the draw offers. Equal counts
            // pass.
            if (qtc > ext.Qtc)
                return "Extração " + ext.No + " " + ext.DL.ToString("dd/MM HH:mm") + " limitada a " + ext.Qtc.ToString() + " corridas";

            return "";
        }

        /// <summary>
        /// This returns the first failing rule's message, or "" when the line is complete. Unlike
        /// ValidarStepMensagem, it shows no toast.
        /// </summary>
        public string Validacao()
        {
            // Checks counts only: the length of Corridas as the number of positions, then how many
            // selections there are, then the size of each selection. Digit lengths and stakes are
            // left to ValidarStepMensagem. For example, CorridasMinimo 2 and Corridas "5" give
            // "Você deve informar no mínimo 2 colocações.".
            if (Corridas.Length < FaixaZoo.CorridasMinimo)
                return "Você deve informar no mínimo " + FaixaZoo.CorridasMinimo.ToString() + (FaixaZoo.CorridasMinimo == 1 ? " colocação" : " colocações.");
            if (Corridas.Length > FaixaZoo.CorridasMaximo)
                return "Você deve informar no máximo " + FaixaZoo.CorridasMaximo.ToString() + (FaixaZoo.CorridasMaximo == 1 ? " colocação" : " colocações.");
		    // Corridas length is the number of positions chosen, and it must lie within the
		    // table's inclusive minimum and maximum.
		    List<List<string>> s = GetString2Selecao(Selecao);
		    // An empty parse result fails with the one-number message before the upper bound on
		    // selections is tested.
		    if (s.Count < 1)
			    return "Você deve informar no mínimo 1 número.";
		    // For example, SelecaoMaximox 2 with three parsed selections fails with "Você deve
		    // informar no máximo 2 seleções.". The limit is inclusive, so exactly two selections
		    // pass.
		    if (s.Count > FaixaZoo.SelecaoMaximox)
			    return "Você deve informar no máximo " + FaixaZoo.SelecaoMaximox.ToString() + (FaixaZoo.SelecaoMaximox == 1 ? " seleção" : " seleções.");
		    // Each selection is measured against the range's SubSelecaoMinimo, not the line's own
		    // SubSelecao. A selection larger than the line's chosen size still passes here, and
		    // the selections are checked in order, so only the first short one is reported.
		    foreach (var v in s)
		    {
			    // Every selection must reach SubSelecaoMinimo numbers. With a minimum of 2 and a
			    // selection of 1, f is 1.
			    int f = FaixaZoo.SubSelecaoMinimo - v.Count;
			    if (f > 0)
				    return "Seleção incompleta - informe mais " + f.ToString() + (f == 1 ? " números." : " números.");
		    }
            return "";
        }
        /// <summary>
        /// This is the boolean form of ValidarStepMensagem. A failing step still shows its toast,
        /// because the message method shows it before returning.
        /// </summary>
        public bool ValidarStep(EmitirZooEditarDetalhe.ENStep stepavalidar)
        {
            return ValidarStepMensagem(stepavalidar) == "";
        }


        /// <summary>
        /// This validates one wizard step. It returns "" when valid, and otherwise shows a toast
        /// and returns the first failure message. Steps without a case also return "".
        /// </summary>
        public string ValidarStepMensagem(EmitirZooEditarDetalhe.ENStep stepavalidar)
		{
		    // Every failing branch returns immediately, so at most one toast appears per call. msg
		    // reaches the final return only while it is still "".
		    string msg = "";
		    // Each case checks a fixed set of rules in a fixed order and stops at the first
		    // failure. GetNumeros is also the step that Criar runs on a newly derived line.
		    switch (stepavalidar)
		    {
		    // For example, with CorridasMinimo 1, CorridasMaximo 3 and Corridas "1234", the lower
		    // test passes and the upper test fails with "Você deve informar no máximo 3
		    // colocações.".
		    case EmitirZooEditarDetalhe.ENStep.GetCorridas:
            {
				    if (Corridas.Length < FaixaZoo.CorridasMinimo)
				    {
                        msg = "Você deve informar no mínimo " + FaixaZoo.CorridasMinimo.ToString() + (FaixaZoo.CorridasMinimo == 1 ? " colocação" : " colocações.");
                        GToast.Show(msg);
					    return msg;
				    }
				    if (Corridas.Length > FaixaZoo.CorridasMaximo)
				    {
                        msg = "Você deve informar no máximo " + FaixaZoo.CorridasMaximo.ToString() + (FaixaZoo.CorridasMaximo == 1 ? " colocação" : " colocações.");
                        GToast.Show(msg);
					    return msg;
				    }
				    // SubSelecao is checked only when the table allows a range. When minimum and
				    // maximum are equal, it was set to that value in Criar.
				    if (FaixaZoo.SubSelecaoMinimo != FaixaZoo.SubSelecaoMaximo)
				    {
					    // For example, with a range of 2 to 4, a SubSelecao of 1 fails here and a
					    // SubSelecao of 5 fails the next test. Values 2, 3 and 4 pass.
					    if (SubSelecao < FaixaZoo.SubSelecaoMinimo)
					    {
						    msg = "Você deve informar no mínimo " + FaixaZoo.SubSelecaoMinimo;
                            GToast.Show(msg);
						    return msg;
					    }
					    if (SubSelecao > FaixaZoo.SubSelecaoMaximo)
					    {
						    msg = "Você deve informar no máximo " + FaixaZoo.SubSelecaoMaximo;
                            GToast.Show(msg);
						    return msg;
					    }
				    }
				    break;
            }
		    // The checks run in this order: Selecao is not empty, the selection count via
		    // separators, the digit count of the last entry, and the size of the last selection
		    // against SubSelecao.
		    case EmitirZooEditarDetalhe.ENStep.GetNumeros:
			    {
					// An empty Selecao is rejected here, before GetString2Selecao and Last are
					// used on it.
					if (Selecao.Length == 0)
					{
                        msg = "Você deve informar ao menos uma aposta.";
                        GToast.Show(msg);
					    return msg;
					}

					// Separators are counted instead of parsing the selections, so n selections
					// means n-1 '|' characters. With SelecaoMaximox 3, "a|b|c|d" has 3 bars, which
					// is more than 2, so it is rejected.
					if (Selecao.Count(f => f == '|') > (FaixaZoo.SelecaoMaximox - 1))
					{
                        // The separator test counts raw '|' characters, so it runs before any
                        // parsing. With SelecaoMaximox 1, any '|' at all is rejected.
                        msg = "Você deve informar no máximo " + FaixaZoo.SelecaoMaximox + (FaixaZoo.SelecaoMaximox == 1 ? "número" : "números");
                        GToast.Show(msg);
					    return msg;
					}

					var s = ModalidadeZoo.GetString2Selecao(Selecao);
					// Only the last number of the last selection is checked for digit count, and
					// only the last selection for its size. Earlier entries are not rechecked by
					// this step.
					var e = s.Last()[s.Last().Count - 1];
					// This is the number of digits still missing. With SubSelecaoDigitosMinimo 4
					// and the last entry "12", f is 2.
					int f = (e.Length >= FaixaZoo.SubSelecaoDigitosMinimo ? 0 : FaixaZoo.SubSelecaoDigitosMinimo - e.Length);
					if (f > 0)
					{
						msg = "Seleção incompleta - informe mais " + f.ToString() + (f == 1 ? " dígito." : " dígitos.");
                        GToast.Show(msg);
					    return msg;
					}

					// This is the number of surplus digits. With SubSelecaoDigitosMaximo 2 and the
					// entry "123", f is 1.
					f = (e.Length <= FaixaZoo.SubSelecaoDigitosMaximo ? 0 : e.Length - FaixaZoo.SubSelecaoDigitosMaximo);
					if (f > 0)
					{
						msg = "Seleção com erro - retire " + f.ToString() + (f == 1 ? " dígito." : " dígitos.");
                        GToast.Show(msg);
					    return msg;
					}

					// The last selection must hold exactly SubSelecao numbers. This check covers
					// too few, and the next one covers too many.
					f = (s.Last().Count >= SubSelecao ? 0 : SubSelecao - s.Last().Count);
					if (f > 0)
					{
						msg = "Seleção incompleta - informe mais " + f.ToString() + (f == 1 ? " números." : " números.");
                        GToast.Show(msg);
					    return msg;
					}

					// For example, SubSelecao 2 and a last selection of four numbers give f 2 and
					// "Seleção com erro - retire 2 números.". Exactly two numbers pass both this
					// test and the previous one.
					f = (s.Last().Count <= SubSelecao ? 0 : s.Last().Count - SubSelecao);
					if (f > 0)
					{
						msg = "Seleção com erro - retire " + f.ToString() + (f == 1 ? " número." : " números.");
                        GToast.Show(msg);
					    return msg;
					}
					break;
			    }
		    // This is the lottery-style check. GetString2Selecao is called and s[0] is read before
		    // the count test, so the input has to parse to at least one selection for the step to
		    // reach its messages.
		    case EmitirZooEditarDetalhe.ENStep.GetNumerosLoto:
			    {
					var s = ModalidadeZoo.GetString2Selecao(Selecao);
					var e = s[0];
					// For example, two selections are rejected with "Você deve informar uma
					// aposta." even when each of them holds 20 numbers.
					if (s.Count != 1)
					{
                        msg = "Você deve informar uma aposta.";
                        GToast.Show(msg);
					    return msg;
					}
					// A lottery-style line needs exactly one selection of exactly 20 numbers.
					if (e.Count != 20)
					{
                        msg = "Você deve informar 20 dezenas";
                        GToast.Show(msg);
					    return msg;
				    }
					break;
			    }
		    case EmitirZooEditarDetalhe.ENStep.GetValores:
			    {
					// Both limits come from GetValorMinimo and GetValorMaximo for this type and
					// the agent's table, not from FaixaZoo. The maximum is looked up only after
					// the minimum test has passed.
					decimal mini = ModalidadeZoo.GetValorMinimo(ModalidadeZooId, Contexto.Ctx.PadraoAgenteLogado.TabelaZoo);
					// The stake must lie between the type's minimum and maximum, both inclusive.
					if (ValorNumero < mini)
					{
                        // The "#,##0.00" format prints two decimals with group separators. Which
                        // characters are used for those depends on the current culture.
                        msg = "Valor da aposta inferior ao mínimo permitido (R$ " + mini.ToString("#,##0.00") + ").";
                        GToast.Show(msg);
					    return msg;
					}
					decimal maxi = ModalidadeZoo.GetValorMaximo(ModalidadeZooId, Contexto.Ctx.PadraoAgenteLogado.TabelaZoo);
					if (ValorNumero > maxi)
					{
                        msg = "Valor da aposta superior ao máximo permitido (R$ " + maxi.ToString("#,##0.00") + ").";
                        GToast.Show(msg);
					    return msg;
					}
					break;
			    }
		    case EmitirZooEditarDetalhe.ENStep.GetValoresLoto:
			    {
                    // At least one of the three stakes must be nonzero. A zero stake means that
                    // prize tier is not played, so the limits below apply only to the nonzero
                    // stakes.
                    if(ValorQuina == 0 && ValorQuadra == 0 && ValorTerno == 0)
                    {
                            msg = "Valor Zerado Para Quina, Quadra e terno.";
                            GToast.Show(msg);
                        return msg;
                    }

					// One minimum and one maximum apply to all three stakes alike, and both are
					// looked up once, before any stake is tested.
					decimal mini = ModalidadeZoo.GetValorMinimo(ModalidadeZooId, Contexto.Ctx.PadraoAgenteLogado.TabelaZoo);
					decimal maxi = ModalidadeZoo.GetValorMaximo(ModalidadeZooId, Contexto.Ctx.PadraoAgenteLogado.TabelaZoo);
					// All minimum checks run before any maximum check, so a line with one stake
					// too low and another too high reports the low one.
					if (ValorQuina != 0 && ValorQuina < mini)
					{
						msg = "Valor da Quina inferior ao mínimo permitido (R$ " + mini.ToString("#,##0.00") + ").";
                        GToast.Show(msg);
						return msg;
					}
					if (ValorQuadra != 0 && ValorQuadra < mini)
					{
						msg = "Valor da Quadra inferior ao mínimo permitido (R$ " + mini.ToString("#,##0.00") + ").";
                        GToast.Show(msg);
						return msg;
					}
					if (ValorTerno != 0 && ValorTerno < mini)
					{
						msg = "Valor do Terno inferior ao mínimo permitido (R$ " + mini.ToString("#,##0.00") + ").";
                        GToast.Show(msg);
						return msg;
					}
					// This is reached only when every nonzero stake meets the minimum. For
					// example, with min 1 and max 100, Quina 0, Quadra 150 and Terno 0.5 report
					// the Terno minimum rather than the Quadra maximum.
					if (ValorQuina != 0 && ValorQuina > maxi)
					{
						msg = "Valor da Quina superior ao máximo permitido (R$ " + maxi.ToString("#,##0.00") + ").";
                        GToast.Show(msg);
						return msg;
					}
					if (ValorQuadra != 0 && ValorQuadra > maxi)
					{
						msg = "Valor da Quadra superior ao máximo permitido (R$ " + maxi.ToString("#,##0.00") + ").";
                        GToast.Show(msg);
						return msg;
					}
					if (ValorTerno != 0 && ValorTerno > maxi)
					{
						msg = "Valor do Terno superior ao máximo permitido (R$ " + maxi.ToString("#,##0.00") + ").";
                        GToast.Show(msg);
						return msg;
					}
					break;
			    }
		    }
            return msg;
        }

/// <summary>
/// This returns the bet types a derived line may take when its source line has type v. A type with
/// no case gets an empty list. Each pair listed here needs a matching branch in
/// ImportarDadosDeValex, otherwise that method throws when the line is created.
/// </summary>
public static List<ModalidadeZoo.ENModalidadeZoo> ModalidadesPermitidasParaVale(BelroVan.Pcl.Dto.ModalidadeZoo.ENModalidadeZoo v)
        {
            // The returned list follows the order of the Add calls in the matching case. A new
            // list is built on every call, so callers may change it freely.
            List<ModalidadeZoo.ENModalidadeZoo> ret = new List<ModalidadeZoo.ENModalidadeZoo>();
            // Most cases list the source type among its own destinations. MP, QUAG and QUIG do
            // not, so a line of those types cannot be derived as the same type.
            switch (v)
            {
                // M and MC share twelve destinations. M additionally allows MP, DG and G, which
                // the MC case does not list.
                case ModalidadeZoo.ENModalidadeZoo.M:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.M);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MM);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.C);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.CC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MMCC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.U);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DZ);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DDZ);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MCD);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MP);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MD);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.CD);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DG);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.G);

                    break;
                case ModalidadeZoo.ENModalidadeZoo.MM:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MM);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.CC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MMCC);

                    break;
                // SM, CC, U, DZ and DZDZ each allow only themselves, so a derived line keeps the
                // source's exact type and ImportarDadosDeValex copies Selecao unchanged.
                case ModalidadeZoo.ENModalidadeZoo.SM:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.SM);

                    break;
                case ModalidadeZoo.ENModalidadeZoo.C:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.C);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.CC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.U);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DZ);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.CD);
                     ret.Add(ModalidadeZoo.ENModalidadeZoo.G);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.CC:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.CC);

                    break;
                case ModalidadeZoo.ENModalidadeZoo.MC:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.M);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MM);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.C);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.CC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MMCC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.U);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DZ);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DDZ);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MCD);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MD);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.CD);
                    break;

                case ModalidadeZoo.ENModalidadeZoo.MMCC:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MM);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.CC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MMCC);

                    break;
                case ModalidadeZoo.ENModalidadeZoo.U:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.U);

                    break;
                // G may become G or DZ. For DZ, ImportarDadosDeValex expands every group through
                // GetDezenasFromGrupo into one-number selections.
                case ModalidadeZoo.ENModalidadeZoo.G:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.G);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DZ);
                    break;
                // DG, P and DGC all list each other as destinations. DG and P also allow G.
                case ModalidadeZoo.ENModalidadeZoo.DG:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.G);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DG);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DGC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.P);
                    break;
                // TG reaches G, DG, TG and TGC, while TGC reaches only itself and TG.
                case ModalidadeZoo.ENModalidadeZoo.TG:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.G);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DG);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.TG);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.TGC);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.P:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.G);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DG);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.P);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DGC);
                    break;

                case ModalidadeZoo.ENModalidadeZoo.DZ:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DZ);

                    break;
                case ModalidadeZoo.ENModalidadeZoo.DDZ:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.M);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.U);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DZ);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DDZ);

                    break;
                // TDZ narrows to DZ and DDZ, or stays TDZ.
                case ModalidadeZoo.ENModalidadeZoo.TDZ:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DZ);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DDZ);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.TDZ);

                    break;
                case ModalidadeZoo.ENModalidadeZoo.DGC:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DGC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DG);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.P);
                    break;

                case ModalidadeZoo.ENModalidadeZoo.TGC:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.TGC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.TG);
                    break;

                // MCD offers exactly the same twelve destinations as MC, and ImportarDadosDeValex
                // treats both sources with identical branches.
                case ModalidadeZoo.ENModalidadeZoo.MCD:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.M);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MM);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.C);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.CC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MMCC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.U);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DZ);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DDZ);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MCD);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MD);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.CD);
                    break;

                // MP offers the first ten destinations of the M list, from M through MCD. It does
                // not list MP itself, MD, CD, DG or G.
                case ModalidadeZoo.ENModalidadeZoo.MP:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.M);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MM);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.C);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.CC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MMCC);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.U);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DZ);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DDZ);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MCD);
       
                    break;
                case ModalidadeZoo.ENModalidadeZoo.MD:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.M);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.C);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.U);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DZ);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MCD);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.MD);
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.CD);
                    break;

                case ModalidadeZoo.ENModalidadeZoo.DZDZ:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.DZDZ);
                    break;

                // QUAG and QUIG allow only G, which ImportarDadosDeValex builds from the first two
                // characters of each element.
                case ModalidadeZoo.ENModalidadeZoo.QUAG:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.G);

                    break;
                case ModalidadeZoo.ENModalidadeZoo.QUIG:
                    ret.Add(ModalidadeZoo.ENModalidadeZoo.G);

                    break;
            }
            return ret;
        }
        /// <summary>
        /// Fills this line's Selecao, and for some pairs its SubSelecao, from the source line named
        /// by ValeOrigemIdx. The conversion is chosen by the source type m1 and the destination
        /// type m2. It changes only those members, and for every source except DZDZ it throws when
        /// the pair has no branch.
        /// </summary>
        public void ImportarDadosDeValex()
        {
            // ValeOrigemIdx must equal the Id of a line already in the current bet. With no match,
            // vale is null and reading its ModalidadeZooId throws.
            var vale = EmitirZooAct.Current.Aposta.Detalhes.FirstOrDefault(x => x.Id == this.ValeOrigemIdx);
            // m1 is the source line's type and m2 is this line's own type, which Criar assigns
            // before calling this method.
            var m1 = vale.ModalidadeZooId;
            var m2 = ModalidadeZooId;

            bool preenchido = false;
            // Each case turns the source numbers into the shape the destination type expects.
            // Destinations a case does not handle leave preenchido false.
            switch (m1)
            {
                // For an M source, destinations that take the number shape unchanged copy Selecao
                // as is. The other destinations rebuild it entry by entry from fixed character
                // positions, keeping each source selection as one output selection.
                case ModalidadeZoo.ENModalidadeZoo.M:
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.M ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MM ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MC ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MMCC ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MCD ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MP ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MD)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.C ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.CC ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.CD)
                    {
                        // CC is listed here among the converted destinations, while the MC, MCD,
                        // MM and MMCC sources copy their Selecao to CC unchanged.
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                // This keeps the last three of four characters, so "1234" becomes
                                // "234". Each source entry must be at least four characters long,
                                // or Substring throws.
                                ret.Last().Add(y.Substring(1, 3));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.U)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                // This keeps only the fourth character, so "1234" becomes "4".
                                ret.Last().Add(y.Substring(3, 1));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DZ)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                // This keeps the third and fourth characters, so "1234" becomes
                                // "34".
                                ret.Last().Add(y.Substring(2, 2));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DDZ)
                    {
                        // For example, a source selection holding "1234" and "5678" becomes one
                        // selection of "12", "34", "56" and "78", so its size doubles.
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                // Each source number gives two entries in the same selection, so
                                // "1234" becomes "12" and "34".
                                ret.Last().Add(y.Substring(0, 2));
                                ret.Last().Add(y.Substring(2, 2));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);

                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DG)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                // Both two-digit halves are mapped through GetGrupoFromDezena, so
                                // each source number adds two entries to the selection.
                                ret.Last().Add(ModalidadeZoo.GetGrupoFromDezena(y.Substring(0, 2)));
                                ret.Last().Add(ModalidadeZoo.GetGrupoFromDezena(y.Substring(2, 2)));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);

                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.G)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                // Only the last two digits are mapped through GetGrupoFromDezena,
                                // which gives one entry per source number.
                                ret.Last().Add(ModalidadeZoo.GetGrupoFromDezena(y.Substring(2, 2)));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                     
                        preenchido = true;
                    }

                    break;
                // MM and MMCC accept the same three destinations and copy Selecao unchanged for
                // each of them.
                case ModalidadeZoo.ENModalidadeZoo.MM:
                    switch (m2)
                    {
                        case ModalidadeZoo.ENModalidadeZoo.MM:
                        case ModalidadeZoo.ENModalidadeZoo.MMCC:
                        case ModalidadeZoo.ENModalidadeZoo.CC:
                            Selecao = vale.Selecao;
                            preenchido = true;
                            break;
                    }
                    break;
                case ModalidadeZoo.ENModalidadeZoo.SM:
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.SM)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    break;
                // The C source rebuilds its U, DZ and G entries with the Ends extension instead of
                // fixed Substring positions, and keeps each source selection as one output
                // selection.
                case ModalidadeZoo.ENModalidadeZoo.C:
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.C ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.CC ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.CD)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.U)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                ret.Last().Add(y.Ends(1));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DZ)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                ret.Last().Add(y.Ends(2));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.G)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                // Each G entry comes from passing the Ends(2) result through
                                // GetGrupoFromDezena, so there is one group per source entry.
                                ret.Last().Add(ModalidadeZoo.GetGrupoFromDezena(y.Ends(2)));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;
                    }
                    break;
                case ModalidadeZoo.ENModalidadeZoo.CC:
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.CC)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    break;
                // MC copies Selecao unchanged to seven destinations. C and CD use Ends(3), U uses
                // Ends(1) and DZ uses Ends(2).
                case ModalidadeZoo.ENModalidadeZoo.MC:
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.M ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MM ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MC ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MMCC ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MCD ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.CC ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MD)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.C ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.CD)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                ret.Last().Add(y.Ends(3));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.U)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                ret.Last().Add(y.Ends(1));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DZ)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                ret.Last().Add(y.Ends(2));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DDZ)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                // The DDZ conversion splits each entry at fixed positions, as for
                                // the M source, so each entry needs at least four characters here
                                // too.
                                ret.Last().Add(y.Substring(0, 2));
                                ret.Last().Add(y.Substring(2, 2));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);

                        preenchido = true;
                    }
       
                    break;
                case ModalidadeZoo.ENModalidadeZoo.MMCC:
                    switch (m2)
                    {
                        case ModalidadeZoo.ENModalidadeZoo.MM:
                        case ModalidadeZoo.ENModalidadeZoo.MMCC:
                        case ModalidadeZoo.ENModalidadeZoo.CC:
                            Selecao = vale.Selecao;
                            preenchido = true;
                            break;
                    }
                    break;
                case ModalidadeZoo.ENModalidadeZoo.U:
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.U)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    break;
                case ModalidadeZoo.ENModalidadeZoo.G:
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.G)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DZ)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var g in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            foreach (var x in g)
                            {
                                // Each element of every source selection expands into one
                                // single-number selection for each value GetDezenasFromGrupo
                                // returns. The output therefore usually has more selections than
                                // the source.
                                foreach (var d in ModalidadeZoo.GetDezenasFromGrupo(x))
                                {
                                    ret.Add(new List<string>());
                                    ret.Last().Add(d);
                                }
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;
                    }
                    break;
                // For a DG source, G splits every element out into its own selection, DG copies
                // Selecao, DGC copies it together with SubSelecao, and P builds pairs.
                case ModalidadeZoo.ENModalidadeZoo.DG:
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.G)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var g in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            foreach (var x in g)
                            {
                                ret.Add(new List<string>());
                                // Every element becomes its own one-entry selection built from its
                                // first two characters, so a source selection of three elements
                                // yields three selections.
                                ret.Last().Add(x.Substring(0, 2));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DG)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DGC)
                    {
                        // SubSelecao is copied along with the numbers so that the per-selection
                        // count matches the copied data rather than the destination default.
                        SubSelecao = vale.SubSelecao;
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.P)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var g in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            // The elements are sorted, and each unordered pair i<j becomes a
                            // two-number selection. Each pair is inserted at the front, so the
                            // output runs in reverse order. For example, a,b,c yields [b,c],
                            // [a,c], [a,b].
                            List<string> in1 = g.OrderBy(e => e).ToList();
                            for (int i = 0; i < in1.Count; i++)
                            {
                                for (int j = i + 1; j < in1.Count; j++)
                                {
                                    // Every insert goes to the front, so pairs built from later
                                    // source selections also come before those built from earlier
                                    // ones. For example, a sorted selection of four elements gives
                                    // 4*3/2 = 6 pairs, and a selection of one element gives none.
                                    ret.Insert(0, new List<string>());
                                    ret.First().Add(in1[i]);
                                    ret.First().Add(in1[j]);
                                }
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;


                    }
                    break;
                // As with a DG source, each element's first two characters become a selection of
                // one entry.
                case ModalidadeZoo.ENModalidadeZoo.TG:
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.G)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var g in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            foreach (var x in g)
                            {
                                ret.Add(new List<string>());
                                ret.Last().Add(x.Substring(0, 2));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DG)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var g in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            // This reads g[0], g[1] and g[2], so every source selection needs at
                            // least three elements. It builds the three pairs of those three, and
                            // any further elements are ignored.
                            ret.Last().Add(g[0].Substring(0, 2));
                            ret.Last().Add(g[1].Substring(0, 2));
                            ret.Add(new List<string>());
                            ret.Last().Add(g[0].Substring(0, 2));
                            ret.Last().Add(g[2].Substring(0, 2));
                            ret.Add(new List<string>());
                            ret.Last().Add(g[1].Substring(0, 2));
                            ret.Last().Add(g[2].Substring(0, 2));
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.TG)
                    {
                        // TG to TG and TG to TGC both copy only Selecao. The reverse conversion,
                        // TGC to TG, also copies SubSelecao.
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.TGC)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }

                    break;
                case ModalidadeZoo.ENModalidadeZoo.P:

                    // For a P source, only the G destination rebuilds Selecao. DG, P and DGC all
                    // copy it unchanged.
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.G)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var g in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            foreach (var x in g)
                            {
                                ret.Add(new List<string>());
                                // Each element is copied unchanged as its own single-entry
                                // selection.
                                ret.Last().Add(x);
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DG)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.P)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DGC)
                    {
                            Selecao = vale.Selecao;
                            preenchido = true;
                    }
                    break;
                case ModalidadeZoo.ENModalidadeZoo.DZ:
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.DZ)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    break;
                case ModalidadeZoo.ENModalidadeZoo.DDZ:
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.M ||
                           m2 == ModalidadeZoo.ENModalidadeZoo.MC)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            // The first two entries of each source selection are joined into one
                            // number, so "12" and "34" give "1234". Each selection needs at least
                            // two entries.
                            ret.Last().Add(x[0] + x[1]);
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.U)
                    {
                        // For U and DZ destinations, every entry is flattened into its own
                        // selection through Ends. A source selection of two entries therefore
                        // yields two selections.
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var g in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            foreach (var x in g)
                            {
                                ret.Add(new List<string>());
                                ret.Last().Add(x.Ends(1));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DZ)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var g in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            foreach (var x in g)
                            {
                                ret.Add(new List<string>());
                                ret.Last().Add(x.Ends(2));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DDZ)
                    {
                        // Copying SubSelecao along with the numbers keeps the size check in
                        // ValidarStepMensagem consistent with the copied selections.
                        SubSelecao = vale.SubSelecao;
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    break;
                case ModalidadeZoo.ENModalidadeZoo.TDZ:
                 
                    // For a TDZ source, DZ takes the first two characters of each element as its
                    // own selection, while DDZ builds three pairs per selection from its first
                    // three entries.
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.DZ)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var g in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            foreach (var x in g)
                            {
                                ret.Add(new List<string>());
                                ret.Last().Add(x.Substring(0, 2));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DDZ)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            // This is the same three-pair expansion as for source _11, using the
                            // first two characters of the first three entries.
                            ret.Last().Add(x[0].Substring(0, 2));
                            ret.Last().Add(x[1].Substring(0, 2));

                            ret.Add(new List<string>());
                            ret.Last().Add(x[0].Substring(0, 2));
                            ret.Last().Add(x[2].Substring(0, 2));

                            ret.Add(new List<string>());
                            ret.Last().Add(x[1].Substring(0, 2));
                            ret.Last().Add(x[2].Substring(0, 2));
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.TDZ)
                    {
                        SubSelecao = vale.SubSelecao;
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    break;
                case ModalidadeZoo.ENModalidadeZoo.DGC:
                    // DGC to DGC copies only Selecao, so SubSelecao keeps the value Criar set. DGC
                    // to DG also copies the source's SubSelecao.
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.DGC)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DG)
                    {
                        SubSelecao = vale.SubSelecao;
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.P)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        // This parses the raw string directly instead of using GetString2Selecao.
                        // Each pair is kept as a single comma-joined string, and the pairs come
                        // out in forward order, unlike the _10 to _12 branch.
                        foreach (string m in vale.Selecao.Split("|"))
                        {
                            // For example, a selection "01,02,03" gives three selections holding
                            // one string each: "01,02", "01,03" and "02,03". A selection with a
                            // single element produces no pair.
                            string[] gp = m.Split(",");
                            for (int i = 0; i <= gp.Length - 1; i++)
                            {
                                for (int j = i + 1; j <= gp.Length - 1; j++)
                                {
                                    ret.Add(new List<string> { gp[i] + "," + gp[j] });
                                }
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;
                    }
                    break;
                case ModalidadeZoo.ENModalidadeZoo.TGC:
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.TGC)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    // This is not chained with else, but m2 cannot match both tests, so at most
                    // one branch runs.
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.TG)
                    {
                        SubSelecao = vale.SubSelecao;
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    break;

                case ModalidadeZoo.ENModalidadeZoo.MCD:
                    // The branch layout and the Ends lengths used here are identical to those of
                    // the MC source.
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.M ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MM ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MC ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MMCC ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MCD ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.CC ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MD)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.C ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.CD)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                ret.Last().Add(y.Ends(3));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.U)
                    {
                        List<List<string>> ret = new List<List<string>>();

                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                ret.Last().Add(y.Ends(1));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DZ)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                ret.Last().Add(y.Ends(2));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DDZ)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                ret.Last().Add(y.Substring(0, 2));
                                ret.Last().Add(y.Substring(2, 2));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);

                        preenchido = true;
                    }
                    break;

                case ModalidadeZoo.ENModalidadeZoo.MP:
                    // The MP source uses the same fixed positions as the M source for C, CC, U, DZ
                    // and DDZ, and copies Selecao unchanged to M, MM, MC, MMCC and MCD.
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.M ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MM ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MC ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MMCC ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.MCD)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.C ||
                        m2 == ModalidadeZoo.ENModalidadeZoo.CC)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                ret.Last().Add(y.Substring(1, 3));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.U)
                    {
                        List<List<string>> ret = new List<List<string>>();

                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                ret.Last().Add(y.Substring(3, 1));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DZ)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                ret.Last().Add(y.Substring(2, 2));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DDZ)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                ret.Last().Add(y.Substring(0, 2));
                                ret.Last().Add(y.Substring(2, 2));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);

                        preenchido = true;
                    }
                    break;
                case ModalidadeZoo.ENModalidadeZoo.MD:
                    // The MD source uses the same fixed positions as M for C, CD, U and DZ. It
                    // copies Selecao unchanged to M, MCD and MD.
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.M || m2 == ModalidadeZoo.ENModalidadeZoo.MCD || m2 == ModalidadeZoo.ENModalidadeZoo.MD)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.C || m2 == ModalidadeZoo.ENModalidadeZoo.CD)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                ret.Last().Add(y.Substring(1, 3));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.U)
                    {
                        List<List<string>> ret = new List<List<string>>();

                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                ret.Last().Add(y.Substring(3, 1));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    else if (m2 == ModalidadeZoo.ENModalidadeZoo.DZ)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var x in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            ret.Add(new List<string>());
                            foreach (var y in x)
                            {
                                ret.Last().Add(y.Substring(2, 2));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    break;
                   
                case ModalidadeZoo.ENModalidadeZoo.DZDZ:
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.DZDZ)
                    {
                        Selecao = vale.Selecao;
                        preenchido = true;
                    }
                    // This case returns instead of breaking, so the final preenchido check below
                    // never runs when the source line is of type _22.
                    return;

                // QUAG and QUIG convert identically: each element's first two characters become a
                // selection of one entry, and only G is accepted as a destination.
                case ModalidadeZoo.ENModalidadeZoo.QUAG:
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.G)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var g in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            foreach (var x in g)
                            {
                                ret.Add(new List<string>());
                                ret.Last().Add(x.Substring(0, 2));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;

                    }
                    break;

                case ModalidadeZoo.ENModalidadeZoo.QUIG:
                    if (m2 == ModalidadeZoo.ENModalidadeZoo.G)
                    {
                        List<List<string>> ret = new List<List<string>>();
                        foreach (var g in ModalidadeZoo.GetString2Selecao(vale.Selecao))
                        {
                            foreach (var x in g)
                            {
                                ret.Add(new List<string>());
                                ret.Last().Add(x.Substring(0, 2));
                            }
                        }
                        Selecao = ModalidadeZoo.GetSelecao2String(ret);
                        preenchido = true;
                    }
                    break;
            }
            // Every source and destination pair without a branch above ends here. Criar lets this
            // exception propagate to its caller.
            if (!preenchido)
                throw new System.Exception("Vale não setado de " + m1.ToString() + " Para " + m2.ToString());
        }
    }
}
