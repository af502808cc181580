/*
 * Runs a modal wizard that creates or edits one bet detail (EmitirZooDetalheAux) of the current
 * EmitirZooAct bet. The generic path asks for races and options, then numbers, then amounts; the L
 * modality gets a 100-number grid and three tiered amounts instead. GetSteps picks the ordered
 * step list from the modality. Assigning the step property inflates that step's layout into
 * llbody, wires its keypads and rebinds the navigation bar through PlugVcr. Each key press writes
 * straight back into detalhe fields (Selecao, Complemento, Corridas, Valor and the loto tiers), so
 * the object mirrors the screen, and the final buttons validate, save the detail into the bet,
 * close the dialog and adjust the bet's active vale index.
 */
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;

using System;
using System.Linq;
using BelroVan.Pcl.Dto;
using System.Collections.Generic;
using static BelroVan.Pcl.Dto.ModalidadeZoo;
using static BelroVan.Pcl.Dto.TabelaZooFaixaBaseRoot;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Lives as long as its dialog: the constructor shows it and the step property drives every
    /// screen change afterwards. The detalhe passed in is edited in place as keys are pressed, and
    /// is added to or updated in the bet through LogicaFinalizarx.
    /// </summary>
    public class EmitirZooEditarDetalhe
    {
        /// <summary>
        /// Dialog hosting every step; closed by finishing, abandoning or deleting the detail.
        /// </summary>
        private GDialog gd;

        private EmitirZooDetalheAux detalhe;
        private EmitirZooAct act;
        /// <summary>
        /// True when detalhe is not yet in the bet: it chooses AddDetalhe over UpdateDetalhe on
        /// finish, hides the delete icon, and is required for the Abandonar and Vale buttons to
        /// appear.
        /// </summary>
        private bool novo;

        private View v;


        /// <summary>
        /// Container that each step clears and inflates its own layout into; it must be found
        /// before the first step is assigned.
        /// </summary>
        private LinearLayout llbody;

        /// <summary>
        /// Navigation buttons, re-found in each step layout by PlugVcr; they stay null until the
        /// first step layout has been wired, which the step setter checks before touching them.
        /// </summary>
        private Button btabandonar;
        private Button btanterior;
        private Button btproximo;
        private Button btvale;
        private Button btnovamodalidade;
        private Button btfinalizar;



        /// <summary>
        /// Numbers typed on the keypad step: each inner list is one line of sub-selections, and
        /// each string holds the digits typed so far for one sub-selection. It is kept with at
        /// least one line and a non-empty last line, because GetSubSelecao reads the last entry of
        /// the last line.
        /// </summary>
        List<List<string>> Selecoes = new List<List<string>>();

        /// <summary>
        /// Modalities allowed to follow as a vale; an empty list keeps the Vale button hidden.
        /// </summary>
        private List<ModalidadeZoo.ENModalidadeZoo> modalidadesvalidasxxz = new List<ModalidadeZoo.ENModalidadeZoo>();

        /// <summary>
        /// Stores the arguments, computes the vale modalities and the steps, then builds and shows
        /// the dialog. The first step is assigned last because its setter needs steps, llbody and
        /// the dialog content. An exception while building is shown in an error dialog instead of
        /// reaching the caller.
        /// </summary>
        public EmitirZooEditarDetalhe(EmitirZooAct acti, EmitirZooDetalheAux d, bool detnovo)
        {
            act = acti;
            detalhe = d;
            novo = detnovo;

            // When the bet already has an active vale (ValeAtivoIdx non-zero) the allowed
            // modalities come from that vale detail's modality; otherwise from this detail's own
            // modality.
            modalidadesvalidasxxz = EmitirZooDetalheAux.ModalidadesPermitidasParaVale(EmitirZooAct.Current.Aposta.ValeAtivoIdx == 0 ? d.ModalidadeZooId : EmitirZooAct.Current.Aposta.GetDetalheById(EmitirZooAct.Current.Aposta.ValeAtivoIdx).ModalidadeZooId);

            steps = GetSteps(d);

            // stepx records how far construction got, so the error dialog names the stage: an
            // exception raised after stepx became "a2" is reported as "Erro:-a2".
            string stepx = "a";
            try
            {
                gd = new GDialog(act);
                stepx = "a1";

                v = act.LayoutInflater.Inflate(Resource.Layout.aposta_emitir_zoo_editar_detalhe, null);

                v.FindViewById<TextView>(Resource.Id.tv1).Text = d.Modalidade.Sigla + " - " + d.Modalidade.Nome;

                ImageView ivapagar = v.FindViewById<ImageView>(Resource.Id.ivapagar);
                // The delete icon only appears when editing a detail that is already in the bet.
                ivapagar.Visibility = Utils.ViewStateTrueVisibleFalseGone(false == novo);
                // After confirmation the detail is removed from the bet, the dialog closes, and a
                // tap on the activity's ivadicionar view is simulated with PerformClick.
                ivapagar.Click += (s, e) =>
                {
                    GDialog.ShowOptions("Excluir este número", Contexto.Ctx.TituloProdutoJB(), "Sim",
                          () =>
                          {
                              act.Aposta.RemoveDetalhe(detalhe);
                              gd.Dismiss();
                              act.ivadicionar.PerformClick();
                          }, "Não", () => { }, "");
                };


                stepx = "a2";
                llbody = v.FindViewById<LinearLayout>(Resource.Id.llbody);


                stepx = "a3";
                gd.SetContentView(v);
                // Outside taps are enabled for Show and disabled right after, so once shown the
                // dialog cannot be dismissed by tapping outside it.
                gd.SetCanceledOnTouchOutside(true);
                // Centered, sized by Utils.PxWidthTelax(95) and Utils.PxHeightTela(90).
                gd.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(95), Utils.PxHeightTela(90));
                gd.SetCanceledOnTouchOutside(false);

                stepx = "a4a";
                // Assigning the first step runs its setter, which inflates that screen and wires
                // the buttons; with an empty step list First throws, and the catch reports it with
                // stage "a4a".
                step = steps.First();
                stepx = "a5";

                stepx = "99";
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(act, ex, "Erro:-" + stepx);
            }
        }

        /// <summary>
        /// Every modality listed in the switch gets races, numbers, then amounts, except L, which
        /// gets the loto numbers grid and the three-tier loto amounts. A modality absent from the
        /// switch yields an empty list. For a vale detail the numbers step is dropped, so the list
        /// becomes GetCorridas then GetValores, and the amounts step reloads Selecoes from the
        /// stored Selecao instead.
        /// </summary>
        private static List<ENStep> GetSteps(EmitirZooDetalheAux d)
        {
            var re = new List<ENStep>();

            switch (d.ModalidadeZooId)
            {
                case ModalidadeZoo.ENModalidadeZoo.M:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.MM:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.SM:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.C:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.CC:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.MC:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.MCD:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.MMCC:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.U:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.G:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.GC:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.DG:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.DGC:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.TG:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.TGC:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.P:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.DZ:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.DDZ:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.TDZ:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;


                case ModalidadeZoo.ENModalidadeZoo.L:
                    re.Add(ENStep.GetNumerosLoto);
                    re.Add(ENStep.GetValoresLoto);
                    break;

                case ModalidadeZoo.ENModalidadeZoo.MP:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;

                case ModalidadeZoo.ENModalidadeZoo.DZDZ:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;

                case ModalidadeZoo.ENModalidadeZoo.DDZC:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;

                case ModalidadeZoo.ENModalidadeZoo.MD:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;

                case ModalidadeZoo.ENModalidadeZoo.CD:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;

                case ModalidadeZoo.ENModalidadeZoo.TDZC:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;

                case ModalidadeZoo.ENModalidadeZoo.QUAG:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
                case ModalidadeZoo.ENModalidadeZoo.QUIG:
                    re.Add(ENStep.GetCorridas);
                    re.Add(ENStep.GetNumeros);
                    re.Add(ENStep.GetValores);
                    break;
            }

            // Only the generic numbers step is removed; L's loto steps stay even for a vale
            // detail.
            if (d.IsVale() && re.Contains(ENStep.GetNumeros))
            {
                re.Remove(ENStep.GetNumeros);
            }

            return re;
        }


        /// <summary>
        /// Wizard screens; their order is held in steps, not in this enum.
        /// </summary>
        public enum ENStep
        {
            GetCorridas,
            GetNumeros,
            GetNumerosLoto,
            GetValores,
            GetValoresLoto,
        }
        private ENStep pstep;
        /// <summary>
        /// Setting the step stores it first, then builds that screen, then sets the navigation bar
        /// from the step's position in steps. Example for a new detail with GetCorridas,
        /// GetNumeros, GetValores: on GetCorridas only Abandonar and &gt; show; on GetNumeros &lt;
        /// and &gt; show; on GetValores &lt;, Continuar Apostando, Finalizar Aposta and, when vale
        /// modalities exist, Vale show.
        /// </summary>
        public ENStep step
        {
            get { return pstep; }
            set
            {
                pstep = value;
             

                // The switch reads step after pstep is set, and a screen may assign step again
                // (GetCorridas skips itself when it has nothing to ask). The inner assignment
                // builds the next screen, and this outer call then recomputes visibility from the
                // new pstep.
                switch (step)
                {
                    case ENStep.GetCorridas:
                        LogicaStepGetCorridas();
                        break;
                    case ENStep.GetNumeros:
                        LogicaStepGetNumerosx();
                        break;
                    case ENStep.GetNumerosLoto:
                        LogicaStepGetNumerosLoto();
                        break;
                    case ENStep.GetValores:
                        LogicaStepGetValores();
                        break;
                    case ENStep.GetValoresLoto:
                        LogicaStepGetValoresLoto();
                        break;
                }

                // The buttons exist only after a step layout has been passed to PlugVcr, which
                // each step method does before returning.
                if (btabandonar != null)
                {
                    btabandonar.Visibility = Utils.ViewStateTrueVisibleFalseGone(step == steps.First() && (true == novo));
                    btanterior.Visibility = Utils.ViewStateTrueVisibleFalseGone(step != steps.First());
                    btproximo.Visibility = Utils.ViewStateTrueVisibleFalseGone(step != steps.Last());
                    btnovamodalidade.Visibility = Utils.ViewStateTrueVisibleFalseGone(step == steps.Last());
                    btvale.Visibility = Utils.ViewStateTrueVisibleFalseGone(step == steps.Last() && modalidadesvalidasxxz.Count > 0 && (true == novo));
                    btfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseGone(step == steps.Last());

                }
            }
        }
        /// <summary>
        /// Ordered screens from GetSteps; navigation moves by IndexOf plus or minus one, so entries
        /// must be distinct.
        /// </summary>
        private List<ENStep> steps ;


        /// <summary>
        /// Checks the current step's data through detalhe.ValidarStep before moving forward or
        /// finishing; going back does not validate.
        /// </summary>
        private bool ValidarNext()
        {

            return detalhe.ValidarStep(step);
        }
        /// <summary>
        /// Each step layout carries its own copy of the navigation bar, so this runs for every
        /// screen, replacing the field references and attaching handlers to the newly inflated
        /// buttons.
        /// </summary>
        private void PlugVcr(View v)
        {
            btabandonar = v.FindViewById<Button>(Resource.Id.btabandonar);
            btabandonar.Text = "Abandonar";
            btabandonar.Click += (s, e) => {
                LogicaAbandonar();
            };

            btanterior = v.FindViewById<Button>(Resource.Id.btanterior);
            btanterior.Text = "<";
            btanterior.Click += (s, e) => {
                // No bounds check is needed because the step setter hides < on the first step.
                step = steps[steps.IndexOf(step) - 1];
            };
            btproximo = v.FindViewById<Button>(Resource.Id.btproximo);
            btproximo.Text = ">";
            btproximo.Click += (s, e) => {
                if (ValidarNext())
                {
                    // > is hidden on the last step, so the next index always exists.
                    step = steps[steps.IndexOf(step) + 1];
                }
            };

            btvale = v.FindViewById<Button>(Resource.Id.btvale);
            btvale.Text = "Vale";
            // Vale and Continuar Apostando both save and then start another detail; Vale also asks
            // LogicaFinalizarx to record this detail as the active vale.
            btvale.Click += (s, e) => {
                if (ValidarNext())
                {
                    LogicaFinalizarx(true, true);
                }
            };
          
            btnovamodalidade = v.FindViewById<Button>(Resource.Id.btnovamodalidade);
            btnovamodalidade.Text = "Continuar Apostando";
            btnovamodalidade.Click += (s, e) => {
                if (ValidarNext())
                {
                    LogicaFinalizarx(true, false);
                }
            };
            btfinalizar = v.FindViewById<Button>(Resource.Id.btfinalizar);
            btfinalizar.Text = "Finalizar Aposta";
            // Saves without starting another detail and clears any active vale index.
            btfinalizar.Click += (s, e) => {
                if (ValidarNext())
                {
                    LogicaFinalizarx(false, false);
                }
            };
        }
        private View ViewInformarCorridas;
        private Button btle;
        private Button btlm;
        private Button btld;
        private Button btl2;
        private Button btlt;
        /// <summary>
        /// Builds the races screen from detalhe.FaixaZoo. Each of five sections (race picker,
        /// sub-selection count, vale volta, block, side) is shown only when the range calls for a
        /// choice: the race picker is hidden for block ranges or when CorridasMinimo equals
        /// CorridasMaximo, and the sub-selection count is hidden when its minimum equals its
        /// maximum. When all five are hidden the screen skips itself by assigning the next step.
        /// </summary>
        private void LogicaStepGetCorridas()
        {
            llbody.RemoveAllViews();

            // Inflating with llbody as root attaches the layout and returns llbody, so the
            // FindViewById calls below search the whole body.
            ViewInformarCorridas = act.LayoutInflater.Inflate(Resource.Layout.aposta_emitir_zoo_editar_detalhe_get_corridas, llbody);

            PlugVcr(ViewInformarCorridas);

            var llcorrida = ViewInformarCorridas.FindViewById<LinearLayout>(Resource.Id.llcorrida);
            llcorrida.Visibility = Utils.ViewStateTrueVisibleFalseGone(!detalhe.FaixaZoo.Bloco && detalhe.FaixaZoo.CorridasMinimo != detalhe.FaixaZoo.CorridasMaximo);
            if (llcorrida.Visibility == ViewStates.Visible)
            {
                // The adapter instance is not stored here.
                new ZooSelecionarCorridaAdp(act, detalhe, ViewInformarCorridas);
            }

            var llsubselecao = ViewInformarCorridas.FindViewById<LinearLayout>(Resource.Id.llsubselecao);

            llsubselecao.Visibility = Utils.ViewStateTrueVisibleFalseGone(detalhe.FaixaZoo.SubSelecao && detalhe.FaixaZoo.SubSelecaoMinimo != detalhe.FaixaZoo.SubSelecaoMaximo);
            if (llsubselecao.Visibility == ViewStates.Visible)
            {
                TextView tvsubselecao = ViewInformarCorridas.FindViewById<TextView>(Resource.Id.tvsubselecao);
                tvsubselecao.Text = "Quantidade de " + ModalidadeZoo.GetLabelSubselecao(detalhe.ModalidadeZooId) + ":";
                new ZooSelecionarSubSelecaoAdp(act, detalhe, ViewInformarCorridas);
            }

            var llvalevolta = ViewInformarCorridas.FindViewById<LinearLayout>(Resource.Id.llvaleVolta);
            llvalevolta.Visibility = Utils.ViewStateTrueVisibleFalseGone(detalhe.FaixaZoo.ValeVolta);
            if (llvalevolta.Visibility == ViewStates.Visible)
            {
                TextView tvsubselecao = ViewInformarCorridas.FindViewById<TextView>(Resource.Id.tvvalevolta);
                tvsubselecao.Text = "Vale Volta:";

                var btvv = ViewInformarCorridas.FindViewById<Button>(Resource.Id.btvv);
                // Toggles the |VV| marker in Complemento: removes its first occurrence if present,
                // otherwise appends it, then recolors the button. Example: "|N1|" becomes
                // "|N1||VV|", and a second tap gives "|N1|" back.
                btvv.Click += (s, e) =>
                {
                    int pos = detalhe.Complemento.IndexOf("|VV|");
                    if (pos >= 0)
                    {
                        detalhe.Complemento = detalhe.Complemento.Remove(pos, 4);
                    }
                    else
                    {
                        detalhe.Complemento = detalhe.Complemento + "|VV|";
                    }
                    ZooSelecionarCorridaAdp.CorBotao(btvv, detalhe.Complemento.IndexOf("|VV|") >= 0);
                };
                // Initial color reflects a marker already present when editing.
                ZooSelecionarCorridaAdp.CorBotao(btvv, detalhe.Complemento.IndexOf("|VV|") >= 0);

            }

            var llbloco = ViewInformarCorridas.FindViewById<LinearLayout>(Resource.Id.llbloco);
            llbloco.Visibility = Utils.ViewStateTrueVisibleFalseGone(detalhe.FaixaZoo.Bloco);
            if (llbloco.Visibility == ViewStates.Visible)
            {
                int corridasq = detalhe.FaixaZoo.Corridas.Length / 2;

                TextView tveq = ViewInformarCorridas.FindViewById<TextView>(Resource.Id.tvbloco);
                tveq.Text = "Bloco:";

                // Only three block buttons exist, so GetBlocos must return no more than three
                // entries, each paired with botoesbloco[i].
                List<Button> botoesbloco = new List<Button>();
                botoesbloco.Add(ViewInformarCorridas.FindViewById<Button>(Resource.Id.bt1e));
                botoesbloco.Add(ViewInformarCorridas.FindViewById<Button>(Resource.Id.bt2e));
                botoesbloco.Add(ViewInformarCorridas.FindViewById<Button>(Resource.Id.bt3e));
                foreach (Button b in botoesbloco)
                {
                    b.Visibility = ViewStates.Invisible;
                    // Unused buttons get an empty Tag so the coloring loops can call Tag.ToString
                    // on all three buttons.
                    b.Tag = "";
                }
                var pp = detalhe.FaixaZoo.GetBlocos();
                for (int i = 0; i < pp.Count; i++)
                {
                    TabelaZooFaixaBloco j = pp[i];
                    Button b = botoesbloco[i];
                    b.Visibility = ViewStates.Visible;
                    b.Text = j.Bloco;
                    b.Tag = j.Corridas;
                    // Tapping a block copies its Corridas string into detalhe.Corridas and
                    // recolors all three buttons so only the one whose tag matches looks selected.
                    b.Click += (s, e) =>
                    {
                        detalhe.Corridas = ((Button)s).Tag.ToString();
                        foreach (Button bb in botoesbloco)
                        {
                            ZooSelecionarCorridaAdp.CorBotao(bb, detalhe.Corridas == bb.Tag.ToString());
                        }
                    };
                }
                foreach (Button bb in botoesbloco)
                {
                    ZooSelecionarCorridaAdp.CorBotao(bb, detalhe.Corridas == bb.Tag.ToString());
                }

            }
            var lllado = ViewInformarCorridas.FindViewById<LinearLayout>(Resource.Id.lllado);
            lllado.Visibility = Utils.ViewStateTrueVisibleFalseGone(detalhe.FaixaZoo.Lado);
            if (lllado.Visibility == ViewStates.Visible)
            {
                TextView tvlado = ViewInformarCorridas.FindViewById<TextView>(Resource.Id.tvlado);
                tvlado.Text = "Lado:";

                btle = ViewInformarCorridas.FindViewById<Button>(Resource.Id.btle);
                btlm = ViewInformarCorridas.FindViewById<Button>(Resource.Id.btlm);
                btld = ViewInformarCorridas.FindViewById<Button>(Resource.Id.btld);
                btl2 = ViewInformarCorridas.FindViewById<Button>(Resource.Id.btl2);
                btlt = ViewInformarCorridas.FindViewById<Button>(Resource.Id.btlt);

                // Modality C offers three sides (btlm and btlt hidden), P offers four (btlt
                // hidden), and other modalities with Lado show all five.
                switch (detalhe.ModalidadeZooId)
                {

                    case ModalidadeZoo.ENModalidadeZoo.C:
                        btlm.Visibility = ViewStates.Gone;
                        btlt.Visibility = ViewStates.Gone;
                        break;
                    case ModalidadeZoo.ENModalidadeZoo.P:
                        btlt.Visibility = ViewStates.Gone;
                        break;
                }
                // Each side button maps to one marker that SetarLado writes into Complemento.
                btle.Click += (s, e) =>
                {
                    SetarLado("|N2|");
                };
                btlm.Click += (s, e) =>
                {
                    SetarLado("|N12N|");
                };
                btld.Click += (s, e) =>
                {
                    SetarLado("|N1|");
                };
                btl2.Click += (s, e) =>
                {
                    SetarLado("|N1N2|");
                };
                btlt.Click += (s, e) =>
                {
                    SetarLado("|NTTN|");
                };
                ResolveBotaoLado();
            }


            // Nothing to ask on this screen, so the step moves straight on; this relies on
            // GetCorridas never being the last entry, which holds for each list GetSteps builds.
            if (llcorrida.Visibility != ViewStates.Visible && llsubselecao.Visibility != ViewStates.Visible && llvalevolta.Visibility != ViewStates.Visible && llbloco.Visibility != ViewStates.Visible && lllado.Visibility != ViewStates.Visible)
            {
                step = steps[steps.IndexOf(step) + 1];
            }
        }
        /// <summary>
        /// Replaces the current side marker in Complemento: the first occurrence of each of the
        /// five side markers is removed, then the chosen one is appended, leaving other markers
        /// such as |VV| in place. Example: "|VV||N1|" with btle tapped becomes "|VV|" and then
        /// "|VV||N2|". The markers do not overlap as substrings, so removing |N1| never cuts into
        /// |N1N2|.
        /// </summary>
        private void SetarLado(string ladoasetar)
        {
            int pos = detalhe.Complemento.IndexOf("|N2|");
            if (pos >= 0)
            {detalhe.Complemento = detalhe.Complemento.Remove(pos, 4);}
            int pos2 = detalhe.Complemento.IndexOf("|N1|");
            if (pos2 >= 0)
            {detalhe.Complemento = detalhe.Complemento.Remove(pos2, 4);}
            int pos3 = detalhe.Complemento.IndexOf("|N1N2|");
            if (pos3 >= 0)
            {detalhe.Complemento = detalhe.Complemento.Remove(pos3, 6);}
            int pos4 = detalhe.Complemento.IndexOf("|N12N|");
            if (pos4 >= 0)
            {detalhe.Complemento = detalhe.Complemento.Remove(pos4, 6);}
            int pos5 = detalhe.Complemento.IndexOf("|NTTN|");
            if (pos5 >= 0)
            {detalhe.Complemento = detalhe.Complemento.Remove(pos5, 6);}
            detalhe.Complemento = detalhe.Complemento + ladoasetar;

            ResolveBotaoLado();
        }
        /// <summary>
        /// Colors each side button by whether its marker is in Complemento; the buttons are only
        /// found when the Lado section is shown, which is also the only place this runs from.
        /// </summary>
        private void ResolveBotaoLado()
        {
            ZooSelecionarCorridaAdp.CorBotao(btle, detalhe.Complemento.IndexOf("|N2|") >= 0);
            ZooSelecionarCorridaAdp.CorBotao(btlm, detalhe.Complemento.IndexOf("|N12N|") >= 0);
            ZooSelecionarCorridaAdp.CorBotao(btld, detalhe.Complemento.IndexOf("|N1|") >= 0);
            ZooSelecionarCorridaAdp.CorBotao(btl2, detalhe.Complemento.IndexOf("|N1N2|") >= 0);
            ZooSelecionarCorridaAdp.CorBotao(btlt, detalhe.Complemento.IndexOf("|NTTN|") >= 0);
        }

        private View ViewInformarNumeros;
        private TextView tvselecao;
        /// <summary>
        /// Rebuilds Selecoes from the stored detalhe.Selecao, or a single empty sub-selection when
        /// nothing is stored, so coming back to this step resumes where the user left off. Keypad
        /// views are keyed by label in ButtonsNumeros, but clicks dispatch on each view's Tag, so
        /// the layout's tags must equal those keys. The empty-key call renders the selection and
        /// key states before any press.
        /// </summary>
        private void LogicaStepGetNumerosx()
        {
            Selecoes.Clear();
            if (detalhe.Selecao.Length == 0)
            {
                Selecoes.Add(new List<string>());
                Selecoes[0].Add("");
            }
            else
            {
                Selecoes.AddRange(ModalidadeZoo.GetString2Selecao(detalhe.Selecao));
            }
            llbody.RemoveAllViews();
            ViewInformarNumeros = act.LayoutInflater.Inflate(Resource.Layout.aposta_emitir_zoo_editar_detalhe_get_numeros, llbody);

            tvselecao = ViewInformarNumeros.FindViewById<TextView>(Resource.Id.tvselecao);

            ButtonsNumeros.Clear();
            ButtonsNumeros.Add("0", ViewInformarNumeros.FindViewById<Button>(Resource.Id.bt0));
            ButtonsNumeros.Add("1", ViewInformarNumeros.FindViewById<Button>(Resource.Id.bt1));
            ButtonsNumeros.Add("2", ViewInformarNumeros.FindViewById<Button>(Resource.Id.bt2));
            ButtonsNumeros.Add("3", ViewInformarNumeros.FindViewById<Button>(Resource.Id.bt3));
            ButtonsNumeros.Add("4", ViewInformarNumeros.FindViewById<Button>(Resource.Id.bt4));
            ButtonsNumeros.Add("5", ViewInformarNumeros.FindViewById<Button>(Resource.Id.bt5));
            ButtonsNumeros.Add("6", ViewInformarNumeros.FindViewById<Button>(Resource.Id.bt6));
            ButtonsNumeros.Add("7", ViewInformarNumeros.FindViewById<Button>(Resource.Id.bt7));
            ButtonsNumeros.Add("8", ViewInformarNumeros.FindViewById<Button>(Resource.Id.bt8));
            ButtonsNumeros.Add("9", ViewInformarNumeros.FindViewById<Button>(Resource.Id.bt9));
            ButtonsNumeros.Add("ck", ViewInformarNumeros.FindViewById<ImageButton>(Resource.Id.btck));
            ButtonsNumeros.Add("bk", ViewInformarNumeros.FindViewById<ImageButton>(Resource.Id.btbk));
            foreach (View v in ButtonsNumeros.Values)
            {
                v.Click += (s, e) =>
                {
                    ProcessarKeyboardNumeros(((View)s).Tag.ToString());
                };
            }
            ProcessarKeyboardNumeros("");
            PlugVcr(ViewInformarNumeros);
        }
        Dictionary<string, View> ButtonsNumeros = new Dictionary<string, View>();

        /// <summary>
        /// Applies one key (digits add, bk removes, ck ends the current line), then always
        /// re-renders, writes the selection back to detalhe and refreshes the two action keys.
        /// Backspace is enabled whenever there is something to delete: a non-empty current
        /// sub-selection, more than one entry on the line, or more than one line.
        /// </summary>
        private void ProcessarKeyboardNumeros(string k)
        {
            if (k != "")
            {
                switch (k)
                {
                    case "":
                        break;
                    case "bk":
                        RemoveDigitoSubSelecao();
                        break;
                    case "ck":     /* FIM DA SUBSELEÇÃO*/
                        // ck only sets lf; the new line is created by the next digit in
                        // AddDigitoSubSelecao, so pressing ck twice has no extra effect.
                        lf = true;
                        break;
                    default:
                        AddDigitoSubSelecao(k);
                        break;

                }
            }
            SetSelecao();

            // SELECAO
            if (GetSubSelecao().Length > 0 || Selecoes.Last().Count > 1 || Selecoes.Count > 1)
            {
                ButtonsNumeros["bk"].Enabled = true;
                ((ImageButton)ButtonsNumeros["bk"]).SetImageResource(Resource.Drawable.zooapbkspaceok);
            }
            else
            {
                ButtonsNumeros["bk"].Enabled = false;
                ((ImageButton)ButtonsNumeros["bk"]).SetImageURI(null);
            }

            // The confirm key is only offered when the digit count per sub-selection can vary and
            // the current one lies within SubSelecaoDigitosMinimo..SubSelecaoDigitosMaximo; with a
            // fixed count it stays disabled. Example: with minimum 2 and maximum 4, ck enables
            // after the second digit and stays enabled up to the fourth.
            if (detalhe.FaixaZoo.SubSelecaoDigitosMaximo.ToString() != detalhe.FaixaZoo.SubSelecaoDigitosMinimo.ToString())
            {
                if (GetSubSelecao().Length >= detalhe.FaixaZoo.SubSelecaoDigitosMinimo)
                {
                    if (GetSubSelecao().Length <= detalhe.FaixaZoo.SubSelecaoDigitosMaximo)
                    {
                        ButtonsNumeros["ck"].Enabled = true;
                        ((ImageButton)ButtonsNumeros["ck"]).SetImageResource(Resource.Drawable.zooapcheck);
                        return;
                    }
                }
            }
            ButtonsNumeros["ck"].Enabled = false;
            ((ImageButton)ButtonsNumeros["ck"]).SetImageURI(null);

        }





        /// <summary>
        /// Runs after every key so detalhe.Selecao always matches Selecoes; the same serialized
        /// form is read back by GetString2Selecao when the step is revisited.
        /// </summary>
        private void SetSelecao()
        {
            tvselecao.Text = ModalidadeZoo.GetSelecao2View(Selecoes, detalhe.ModalidadeZooId, 46, true, "");
            detalhe.Selecao = ModalidadeZoo.GetSelecao2String(Selecoes);
        }





        /// <summary>
        /// Appends one digit. For group modalities (EGrupo) it first enforces two-digit groups 01
        /// to 25: the first digit of a group must be 0, 1 or 2, and the completed pair must lie
        /// between 1 and 25, so 2 then 6 (26) or 0 then 0 (00) are refused with a toast. A pending
        /// ck opens a new line unless SelecaoMaximox lines already exist. Then the digit extends
        /// the current sub-selection or starts the next one.
        /// </summary>
        private void AddDigitoSubSelecao(string s)
        {
            bool ee = ModalidadeZoo.EGrupo(detalhe.ModalidadeZooId);
            if (ee == true)
            {
                // Length 2 is treated as a completed group, so this digit will begin the next
                // group.
                if (GetSubSelecao().Length == 0 || GetSubSelecao().Length == 2)
                {
                    if (Int32.Parse(s) != 0 && Int32.Parse(s) != 1 && Int32.Parse(s) != 2)
                    {
                        GToast.Show("Grupo deve iniciar com 0, 1 ou 2");
                        return;

                    }
                }

                if (GetSubSelecao().Length == 1)
                {
                    if (Int32.Parse(GetSubSelecao() + s) > 25)
                    {
                        GToast.Show("Grupo máximo 25");
                        return;

                    }
                }
                if (GetSubSelecao().Length == 1)
                {
                    if (Int32.Parse(GetSubSelecao() + s) < 1)
                    {
                        GToast.Show("Grupo mínimo 01");
                        return;

                    }
                }
            }
            if (lf == true)
            {
                if (Selecoes.Count == detalhe.FaixaZoo.SelecaoMaximox)
                {
                    GToast.Show("Quantidade de apostas alcançado- finalize esta linha");
                    return;
                }
                Selecoes.Add(new List<string>());
                Selecoes.Last().Add("");

                lf = false;
            }
            // Example with SubSelecaoDigitosMaximo 2, SubSelecao 2 and SelecaoMaximox 2, typing 1
            // 2 3 4 5: [["1"]], [["12"]], [["12","3"]], [["12","34"]], then [["12","34"],["5"]];
            // once the second line also holds two full entries, the next digit is refused with a
            // toast.
            if (GetSubSelecao().Length == detalhe.FaixaZoo.SubSelecaoDigitosMaximo)
            {
                if (Selecoes.Last().Count == detalhe.SubSelecao)
                {
                    if (Selecoes.Count == detalhe.FaixaZoo.SelecaoMaximox)
                    {
                        GToast.Show("Quantidade de apostas alcançado- finalize esta linha");
                        return;
                    }
                    else
                    {
                        Selecoes.Add(new List<string>());
                        Selecoes.Last().Add(s);
                    }
                }
                else
                {
                    Selecoes.Last().Add(s);
                }
            }
            else
            {
                // Below the digit maximum the digit is concatenated onto the last sub-selection,
                // including the empty one a new line starts with.
                Selecoes.Last()[Selecoes.Last().Count - 1] = Selecoes.Last()[Selecoes.Last().Count - 1] + s;
            }
        }


        /// <summary>
        /// Set by the ck key and cleared by the next digit or any backspace; while set, the next
        /// digit opens a new line.
        /// </summary>
        bool lf = false;
        /// <summary>
        /// Deletes the last typed digit. Emptying a sub-selection removes it from its line when
        /// others remain, and a line left with an empty final entry is dropped when more lines
        /// exist. Example: [["12","34"],["5"]] becomes [["12","34"]] in one press, and the next
        /// press trims "34" to "3". With only [[""]] nothing changes.
        /// </summary>
        private void RemoveDigitoSubSelecao()
        {
            lf = false;
            string subselecao = GetSubSelecao();
            if (subselecao.Length > 1)
            {
                Selecoes.Last()[Selecoes.Last().Count - 1] = subselecao.Substring(0, subselecao.Length - 1);
            }
            else if (subselecao.Length == 1)
            {
                Selecoes.Last()[Selecoes.Last().Count - 1] = "";
                if (Selecoes.Last().Count > 1)
                {
                    Selecoes.Last().RemoveAt(Selecoes.Last().Count - 1);
                }
                if (Selecoes.Count > 1 && Selecoes.Last().Last().Length == 0)
                {
                    Selecoes.RemoveAt(Selecoes.Count - 1);
                }
            }
        }

        /// <summary>
        /// Relies on Selecoes holding at least one line whose last entry exists, which the step
        /// setup and the add and remove logic maintain.
        /// </summary>
        private string GetSubSelecao()
        {
            return Selecoes.Last()[Selecoes.Last().Count - 1];
        }




        private View ViewInformarValor;
        private TextView tvvalor;
        private Button bttotal;

        /// <summary>
        /// Builds the amount screen: a cents keypad, preset buttons and the divide/each switch
        /// stored in detalhe.Rateado. The switch is only shown when Selecoes has more than one
        /// line, and for a vale detail Selecoes is reloaded from detalhe.Selecao because the
        /// numbers step that normally fills it was skipped. The stored amount is turned back into
        /// keypad digits before the first render.
        /// </summary>
        private void LogicaStepGetValores()
        {
            llbody.RemoveAllViews();

            ViewInformarValor = act.LayoutInflater.Inflate(Resource.Layout.aposta_emitir_zoo_editar_detalhe_get_valores, llbody);

            tvvalor = ViewInformarValor.FindViewById<TextView>(Resource.Id.tvvalor);
            bttotal = ViewInformarValor.FindViewById<Button>(Resource.Id.bttotal);

            Button btdivide = ViewInformarValor.FindViewById<Button>(Resource.Id.btdivide);
            Button btcada = ViewInformarValor.FindViewById<Button>(Resource.Id.btcada);
            // Both switch buttons set Rateado, recolor as a pair and re-render, so ValorTotal is
            // recalculated for the new mode.
            btdivide.Click += (s, e) =>
            {
                detalhe.Rateado = true;
                ZooSelecionarCorridaAdp.CorBotao(btdivide, detalhe.Rateado);
                ZooSelecionarCorridaAdp.CorBotao(btcada, !detalhe.Rateado);
                ProcessarKeyboardValor("");
            };
            btcada.Click += (s, e) =>
            {
                detalhe.Rateado = false;
                ZooSelecionarCorridaAdp.CorBotao(btdivide, detalhe.Rateado);
                ZooSelecionarCorridaAdp.CorBotao(btcada, !detalhe.Rateado);
                ProcessarKeyboardValor("");
            };
            ZooSelecionarCorridaAdp.CorBotao(btdivide, detalhe.Rateado);
            ZooSelecionarCorridaAdp.CorBotao(btcada, !detalhe.Rateado);

            if (detalhe.IsVale())
            {
                Selecoes.Clear();
                Selecoes.AddRange(ModalidadeZoo.GetString2Selecao(detalhe.Selecao));
            }
            // Diagnostic toast with the parsed selection, only when Utils.ISDebugEstacao is true.
            if (Utils.ISDebugEstacao())
            {
                GToast.Show("selecoes " + Utils.SerializeToString(Selecoes, Newtonsoft.Json.Formatting.None));
            }
            btdivide.Visibility = Utils.ViewStateTrueVisibleFalseGone(Selecoes.Count > 1);
            btcada.Visibility = Utils.ViewStateTrueVisibleFalseGone(Selecoes.Count > 1);

            ButtonsValor.Clear();
            ButtonsValor.Add("0", ViewInformarValor.FindViewById<Button>(Resource.Id.bt0));
            ButtonsValor.Add("1", ViewInformarValor.FindViewById<Button>(Resource.Id.bt1));
            ButtonsValor.Add("2", ViewInformarValor.FindViewById<Button>(Resource.Id.bt2));
            ButtonsValor.Add("3", ViewInformarValor.FindViewById<Button>(Resource.Id.bt3));
            ButtonsValor.Add("4", ViewInformarValor.FindViewById<Button>(Resource.Id.bt4));
            ButtonsValor.Add("5", ViewInformarValor.FindViewById<Button>(Resource.Id.bt5));
            ButtonsValor.Add("6", ViewInformarValor.FindViewById<Button>(Resource.Id.bt6));
            ButtonsValor.Add("7", ViewInformarValor.FindViewById<Button>(Resource.Id.bt7));
            ButtonsValor.Add("8", ViewInformarValor.FindViewById<Button>(Resource.Id.bt8));
            ButtonsValor.Add("9", ViewInformarValor.FindViewById<Button>(Resource.Id.bt9));
            ButtonsValor.Add("bk", ViewInformarValor.FindViewById<ImageButton>(Resource.Id.btbk));
            foreach (View v in ButtonsValor.Values)
            {
                v.Click += (s, e) =>
                {
                    ProcessarKeyboardValor(((View)s).Tag.ToString());
                };
            }
            ButtonsPre.Clear();
            ButtonsPre.Add(ViewInformarValor.FindViewById<Button>(Resource.Id.btp1));
            ButtonsPre.Add(ViewInformarValor.FindViewById<Button>(Resource.Id.btp2));
            ButtonsPre.Add(ViewInformarValor.FindViewById<Button>(Resource.Id.btp3));
            ButtonsPre.Add(ViewInformarValor.FindViewById<Button>(Resource.Id.btp4));
            ButtonsPre.Add(ViewInformarValor.FindViewById<Button>(Resource.Id.btp5));
            ButtonsPre.Add(ViewInformarValor.FindViewById<Button>(Resource.Id.btp6));
            ButtonsPre.Add(ViewInformarValor.FindViewById<Button>(Resource.Id.btp7));
            ButtonsPre.Add(ViewInformarValor.FindViewById<Button>(Resource.Id.btp8));
            foreach (View v in ButtonsPre)
            {
                v.Click += (s, e) => {
                    ProcessarKeyboardPre(((View)s).Tag.ToString());
                };
            }
            PlugVcr(ViewInformarValor);



            // Rebuilds the digit list from the stored amount: "#########0.00" always gives two
            // decimals and no group separator, and dropping the decimal separator (comma or point,
            // by culture) leaves cents digits. Example: 12.5 gives "12.50" and then 1, 2, 5, 0,
            // which SetValor turns back into 12.50.
            Valor.Clear();
            if (detalhe.Valor > 0)
            {
                string x = detalhe.Valor.ToString("#########0.00");
                for (int i = 0; i < x.Length; i++)
                {
                    char c = x[i];
                    if (c.ToString() != "," && c.ToString() != ".")
                    {
                        Valor.Add(c.ToString());
                    }
                }
            }
            detalhe.ResolveFracao();
            ProcessarKeyboardValor("");
        }


        /// <summary>
        /// Amount keypad views keyed by label; clicks dispatch on each view's Tag.
        /// </summary>
        Dictionary<string, View> ButtonsValor = new Dictionary<string, View>();
        List<View> ButtonsPre = new List<View>();
        /// <summary>
        /// Typed amount digits, read as cents by SetValor.
        /// </summary>
        List<string> Valor = new List<string>();
        /// <summary>
        /// A preset replaces the whole amount with its Tag's characters, read as cents, so a tag of
        /// "500" would set 5.00; the tags must be digit strings for decimal.Parse in SetValor.
        /// </summary>
        private void ProcessarKeyboardPre(string k)
        {
            Valor.Clear();
            foreach (char c in k)
            {
                Valor.Add(c.ToString());
            }
            ProcessarKeyboardValor("");
        }
        /// <summary>
        /// Applies one key then re-renders; backspace is enabled only while the amount is above
        /// zero, so RemoveDigitoValor is not reached with an empty digit list.
        /// </summary>
        private void ProcessarKeyboardValor(string k)
        {
            if (k != "")
            {
                switch (k)
                {
                    case "":
                        break;
                    case "bk":
                        RemoveDigitoValor();
                        break;
                    default:
                        AddDigitoValor(k);
                        break;
                }
            }
            SetValor();

            if (detalhe.Valor > 0)
            {
                ButtonsValor["bk"].Enabled = true;
                ((ImageButton)ButtonsValor["bk"]).SetImageResource(Resource.Drawable.zooapbkspaceok);
            }
            else
            {
                ButtonsValor["bk"].Enabled = false;
                ((ImageButton)ButtonsValor["bk"]).SetImageURI(null);
            }
        }
        /// <summary>
        /// Turns the digit list into the amount and pushes it into detalhe; the leading "0" keeps
        /// an empty list parseable. Example: digits 1, 5, 0 give "0150", and 150 / 100 = 1.50.
        /// ResolveValor then recomputes detalhe.ValorTotal, which is shown on bttotal.
        /// </summary>
        private void SetValor()
        {
            var valorString = "0";
            foreach (string s in Valor)
            {
                valorString = valorString + s;
            }
            decimal valor = decimal.Parse(valorString) / 100;
            tvvalor.Text = "R$ " + valor.ToString("#,##0.00");
            detalhe.Valor = valor;

            detalhe.ResolveValor();
            bttotal.Text = "R$ " + detalhe.ValorTotal.ToString("#,##0.00");

         
        }

        private void AddDigitoValor(string s)
        {
            Valor.Add(s);
        }
        private void RemoveDigitoValor()
        {
            Valor.RemoveAt(Valor.Count - 1);
        }


        /// <summary>
        /// Adds a new detail or updates an existing one, closes the dialog, then sets the vale
        /// index. With usarvale, ValeAtivoIdx becomes this detail's Id only when no vale is active
        /// yet, so later vale details keep pointing at the first; without it the index is cleared.
        /// Example: Vale on detail 7 with index 0 sets 7; Vale on detail 9 then keeps 7; Finalizar
        /// or Continuar Apostando resets it to 0. novamodalidade then asks the activity for another
        /// detail.
        /// </summary>
        private void LogicaFinalizarx(bool novamodalidade, bool usarvale)
        {
            if (novo)
            {
                EmitirZooAct.Current.Aposta.AddDetalhe(detalhe);
                gd.Dismiss();
            }
            else
            {
                EmitirZooAct.Current.Aposta.UpdateDetalhe(detalhe);
                gd.Dismiss();
            }
            if (usarvale)
            {
                if (EmitirZooAct.Current.Aposta.ValeAtivoIdx == 0)
                {
                    EmitirZooAct.Current.Aposta.ValeAtivoIdx = detalhe.Id;
                }
            }
            else
            {
                EmitirZooAct.Current.Aposta.ValeAtivoIdx = 0;
            }
            if (novamodalidade)
            {
                act.AddDetalhe();
            }
        }
        /// <summary>
        /// A new detail only enters the bet in LogicaFinalizarx, so closing the dialog after
        /// confirmation is enough to discard it.
        /// </summary>
        private void LogicaAbandonar()
        {
            GDialog.ShowOptions("Abandonar este número", Contexto.Ctx.TituloProdutoJB(), "Sim",

              () =>
              {
                  gd.Dismiss();
              }, "Não", () => { }, "");


        }


        private View ViewInformarNumerosLoto;
        private TextView tvqtdloto;
        private LinearLayout llselecaoloto;
        private ImageView ivlimparloto;
        private FrameLayout flsurpresinhaloto;

        /// <summary>
        /// Grid buttons in creation order, so index i is the button labelled and tagged
        /// i.ToString("00"); SetSelecaoLoto relies on this.
        /// </summary>
        private List<Button> ButtonsNumerosLoto = new List<Button>();
        /// <summary>
        /// Chosen two-digit numbers, at most 20, kept unordered until SetSelecaoLoto sorts them.
        /// </summary>
        private List<string> NumerosLoto = new List<string>();
        /// <summary>
        /// Restores the picks from detalhe.Selecao, keeping only two-character entries, then builds
        /// a 10 by 10 grid of buttons 00 to 99 in code and renders it through the empty-key call.
        /// </summary>
        private void LogicaStepGetNumerosLoto()
        {
            ButtonsNumerosLoto.Clear();
            NumerosLoto.Clear();
            if (detalhe.Selecao.Length >= 0)
            {
                List<List<string>> g2 = ModalidadeZoo.GetString2Selecao(detalhe.Selecao);
                foreach (List<string> l in g2)
                {
                    foreach (string a in l)
                    {
                        if (a.Length == 2)
                        {
                            NumerosLoto.Add(a);
                        }
                    }
                }
            }

            llbody.RemoveAllViews();
            ViewInformarNumerosLoto = act.LayoutInflater.Inflate(Resource.Layout.aposta_emitir_zoo_editar_detalhe_get_numeros_loto, llbody);

            tvqtdloto = ViewInformarNumerosLoto.FindViewById<TextView>(Resource.Id.tvqtd);

            flsurpresinhaloto = ViewInformarNumerosLoto.FindViewById<FrameLayout>(Resource.Id.btsurprinha);
            flsurpresinhaloto.Click += (ss, e) => {
                ProcessarKeyboardNumerosLoto("surp");
            };
            ivlimparloto = ViewInformarNumerosLoto.FindViewById<ImageView>(Resource.Id.btlimpar);
            ivlimparloto.Click += (ss, e) => {
                ProcessarKeyboardNumerosLoto("clear");
            };


            llselecaoloto = ViewInformarNumerosLoto.FindViewById<LinearLayout>(Resource.Id.llselecao);

            llselecaoloto.RemoveAllViews();
            int ind = 0;
            // Row i holds numbers 10*i to 10*i+9 because ind counts across both loops.
            for (int i = 0; i < 10; i++)
            {
                LinearLayout llr = new LinearLayout(act);
                llr.Orientation = Orientation.Horizontal;
                llr.Clickable = false;
                var pm = new ViewGroup.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.WrapContent);
                llselecaoloto.AddView(llr, pm);
                llr.SetGravity(GravityFlags.Center);
                for (int j = 0; j < 10; j++)
                {
                    Button button = new Button(act);
                    ButtonsNumerosLoto.Add(button);

                    LinearLayout.LayoutParams plr = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.MatchParent);
                    plr.SetMargins(5, 5, 0, 0);
                    plr.Weight = 1;
                    llr.AddView(button, plr);
                    button.Text = ind.ToString("00");
                    button.SetBackgroundResource(Resource.Drawable.zoobackgroundposby);
                    button.SetTextColor(EmitirZooAct.CorForeNaoSelecionado);
                    button.Tag = ind.ToString("00");
                    button.SetPadding(2, 2, 2, 2);
                    button.SetTextSize(Android.Util.ComplexUnitType.Sp, 18f);
                    button.Click += (ss, e) =>
                    {
                        ProcessarKeyboardNumerosLoto(((View)ss).Tag.ToString());
                    };

                    ind++;
                }

            }


            ProcessarKeyboardNumerosLoto("");

            PlugVcr(ViewInformarNumerosLoto);
        }

        /// <summary>
        /// Keys: "surp" draws random picks, "clear" empties, any other tag toggles that number.
        /// Adding a 21st number is refused with a toast; removing is always allowed.
        /// </summary>
        private void ProcessarKeyboardNumerosLoto(string k)
        {
            if (k != "")
            {
                switch (k)
                {
                    case "":
                        break;
                    case "surp":
                        // The random fill keeps existing picks and tops up to 20 with distinct
                        // numbers 00 to 99 (Next's upper bound is exclusive); when 20 are already
                        // chosen it starts over, so repeated taps draw fresh sets. The loop ends
                        // because only 20 of the 100 values are ever taken.
                        if (NumerosLoto.Count == 20)
                        {
                            NumerosLoto.Clear();
                        }

                        while (NumerosLoto.Count < 20)
                        {
                            int u = Contexto.Ctx.Rnd.Next(0, 100);
                            if (!NumerosLoto.Contains(u.ToString("00")))
                            {
                                NumerosLoto.Add(u.ToString("00"));
                            }
                        }
                        break;
                    case "clear":
                        NumerosLoto.Clear();
                        break;
                    default:
                        if (NumerosLoto.Contains(k))
                        {
                            NumerosLoto.Remove(k);
                        }
                        else
                        {
                            if (NumerosLoto.Count < 20)
                            {
                                NumerosLoto.Add(k);
                            }
                            else
                            {
                                GToast.Show("Você já selecionou 20 números.");
                            }
                        }
                        break;

                }
            }
            SetSelecaoLoto();
            // The clear icon becomes invisible rather than gone when empty, so it keeps its space
            // in the layout.
            ivlimparloto.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(NumerosLoto.Count > 0);
        }
        /// <summary>
        /// Serializes the picks as one line sorted as strings, which matches numeric order because
        /// all are two digits, e.g. 07 before 42. It then recolors all 100 buttons and shows the
        /// pick count.
        /// </summary>
        private void SetSelecaoLoto()
        {
            List<List<string>> r = new List<List<string>>();
            r.Add(new List<string>());

            foreach (string s in NumerosLoto.OrderBy(x => x).ToList())
            {
                r[0].Add(s);
            }

            for (int i = 0; i < 100; i++)
            {
                if (NumerosLoto.Contains(i.ToString("00")))
                {
                    ButtonsNumerosLoto[i].SetBackgroundResource(Resource.Drawable.zoobackgroundposbg);
                    ButtonsNumerosLoto[i].SetTextColor(EmitirZooAct.CorForeSelecionado);
                }
                else
                {
                    ButtonsNumerosLoto[i].SetBackgroundResource(Resource.Drawable.zoobackgroundposb);
                    ButtonsNumerosLoto[i].SetTextColor(EmitirZooAct.CorForeNaoSelecionado);
                }
            }
            detalhe.Selecao = ModalidadeZoo.GetSelecao2String(r);
            tvqtdloto.Text = NumerosLoto.Count.ToString("00");
        }




        private View ViewInformarValorLoto;
        private Button btvl5loto;
        private Button btvl4loto;
        private Button btvl3loto;
        private Button btvltotalloto;
        private TextView tvfaixaloto;
        /// <summary>
        /// Three separate cents amounts keyed "5", "4" and "3" (shown as Quina, Quadra and Terno)
        /// share one keypad, and FaixaValorLoto chooses which list the keys edit. Each stored tier
        /// is turned back into digits the same way as in the generic amount step. The final
        /// PerformClick on btvl5loto selects tier 5 and renders everything.
        /// </summary>
        private void LogicaStepGetValoresLoto()
        {
            ValorLoto.Clear();
            ValorLoto.Add("5", new List<string>());
            ValorLoto.Add("4", new List<string>());
            ValorLoto.Add("3", new List<string>());


            llbody.RemoveAllViews();
            ViewInformarValorLoto = act.LayoutInflater.Inflate(Resource.Layout.aposta_emitir_zoo_editar_detalhe_get_valores_loto, llbody);

            btvl5loto = ViewInformarValorLoto.FindViewById<Button>(Resource.Id.btvl5);
            btvl4loto = ViewInformarValorLoto.FindViewById<Button>(Resource.Id.btvl4);
            btvl3loto = ViewInformarValorLoto.FindViewById<Button>(Resource.Id.btvl3);
            btvltotalloto = ViewInformarValorLoto.FindViewById<Button>(Resource.Id.btvltotal);

            tvfaixaloto = ViewInformarValorLoto.FindViewById<TextView>(Resource.Id.tvfaixa);

            ButtonsValorLoto.Clear();
            ButtonsValorLoto.Add("0", ViewInformarValorLoto.FindViewById<Button>(Resource.Id.bt0));
            ButtonsValorLoto.Add("1", ViewInformarValorLoto.FindViewById<Button>(Resource.Id.bt1));
            ButtonsValorLoto.Add("2", ViewInformarValorLoto.FindViewById<Button>(Resource.Id.bt2));
            ButtonsValorLoto.Add("3", ViewInformarValorLoto.FindViewById<Button>(Resource.Id.bt3));
            ButtonsValorLoto.Add("4", ViewInformarValorLoto.FindViewById<Button>(Resource.Id.bt4));
            ButtonsValorLoto.Add("5", ViewInformarValorLoto.FindViewById<Button>(Resource.Id.bt5));
            ButtonsValorLoto.Add("6", ViewInformarValorLoto.FindViewById<Button>(Resource.Id.bt6));
            ButtonsValorLoto.Add("7", ViewInformarValorLoto.FindViewById<Button>(Resource.Id.bt7));
            ButtonsValorLoto.Add("8", ViewInformarValorLoto.FindViewById<Button>(Resource.Id.bt8));
            ButtonsValorLoto.Add("9", ViewInformarValorLoto.FindViewById<Button>(Resource.Id.bt9));
            ButtonsValorLoto.Add("bk", ViewInformarValorLoto.FindViewById<ImageButton>(Resource.Id.btbk));

            // Choosing a tier only switches FaixaValorLoto and re-renders; amounts already typed
            // for every tier are kept.
            btvl5loto.Click += (s, e) =>
            {
                FaixaValorLoto = "5";
                ProcessarKeyboardValorLoto("");
            };
            btvl4loto.Click += (s, e) =>
            {
                FaixaValorLoto = "4";
                ProcessarKeyboardValorLoto("");
            };
            btvl3loto.Click += (s, e) =>
            {
                FaixaValorLoto = "3";
                ProcessarKeyboardValorLoto("");
            };


            foreach (View v in ButtonsValorLoto.Values)
            {
                v.Click += (s, e) =>
                {
                    ProcessarKeyboardValorLoto(((View)s).Tag.ToString());
                };
            }
            ButtonsPreLoto.Clear();
            ButtonsPreLoto.Add(ViewInformarValorLoto.FindViewById<Button>(Resource.Id.btp1));
            ButtonsPreLoto.Add(ViewInformarValorLoto.FindViewById<Button>(Resource.Id.btp2));
            ButtonsPreLoto.Add(ViewInformarValorLoto.FindViewById<Button>(Resource.Id.btp3));
            ButtonsPreLoto.Add(ViewInformarValorLoto.FindViewById<Button>(Resource.Id.btp4));
            ButtonsPreLoto.Add(ViewInformarValorLoto.FindViewById<Button>(Resource.Id.btp5));
            ButtonsPreLoto.Add(ViewInformarValorLoto.FindViewById<Button>(Resource.Id.btp6));
            ButtonsPreLoto.Add(ViewInformarValorLoto.FindViewById<Button>(Resource.Id.btp7));
            ButtonsPreLoto.Add(ViewInformarValorLoto.FindViewById<Button>(Resource.Id.btp8));
            foreach (View v in ButtonsPreLoto)
            {
                v.Click += (s, e) => {
                    ProcessarKeyboardPreLoto(((View)s).Tag.ToString());
                };
            }
            PlugVcr(ViewInformarValorLoto);


            if (detalhe.ValorQuina > 0)
            {
                string x = detalhe.ValorQuina.ToString("#########0.00");
                for (int i = 0; i < x.Length; i++)
                {
                    char c = x[i];
                    if (c.ToString() != "," && c.ToString() != ".")
                    {
                        ValorLoto["5"].Add(c.ToString());
                    }
                }
            }

            if (detalhe.ValorQuadra > 0)
            {
                string x = detalhe.ValorQuadra.ToString("#########0.00");
                for (int i = 0; i < x.Length; i++)
                {
                    char c = x[i];

                    if (c.ToString() != "," && c.ToString() != ".")
                    {
                        ValorLoto["4"].Add(c.ToString());
                    }
                }
            }

            if (detalhe.ValorTerno > 0)
            {
                string x = detalhe.ValorTerno.ToString("#########0.00");
                for (int i = 0; i < x.Length; i++)
                {
                    char c = x[i];
                    if (c.ToString() != "," && c.ToString() != ".")
                    {
                        ValorLoto["3"].Add(c.ToString());
                    }
                }
            }
            detalhe.ResolveFracao();
            // The handlers are attached above, so this click selects tier 5 and runs the first
            // SetValorLoto.
            btvl5loto.PerformClick();
        }

        /// <summary>
        /// A preset replaces only the selected tier's amount.
        /// </summary>
        private void ProcessarKeyboardPreLoto(string k)
        {
            ValorLoto[FaixaValorLoto].Clear();
            foreach (char c in k)
            {
                ValorLoto[FaixaValorLoto].Add(c.ToString());
            }
            ProcessarKeyboardValorLoto("");
        }
        private void ProcessarKeyboardValorLoto(string k)
        {
            if (k != "")
            {
                switch (k)
                {
                    case "":
                        break;
                    case "bk":
                        RemoveDigitoValorLoto();
                        break;
                    default:
                        AddDigitoValorLoto(k);
                        break;
                }
            }
            SetValorLoto();
        }

        /// <summary>
        /// Recomputes all three tiers every time and writes each to detalhe; detalhe.Valor becomes
        /// their sum before ResolveValor. Example: digits 2, 0, 0 for tier 5 and 5, 0 for tier 3
        /// give 2.00 + 0.00 + 0.50 = 2.50. Backspace follows only the selected tier, so it is
        /// disabled on an empty tier even when other tiers hold amounts.
        /// </summary>
        private void SetValorLoto()
        {
            string l5 = "0";
            foreach (string s in ValorLoto["5"])
            {
                l5 = l5 + s;
            }
            decimal l5v = decimal.Parse(l5) / 100;

            btvl5loto.Text = "R$ " + l5v.ToString("#,##0.00");
            detalhe.ValorQuina = l5v;

            string l4 = "0";
            foreach (string s in ValorLoto["4"])
            {
                l4 = l4 + s;
            }
            decimal l4v = decimal.Parse(l4) / 100;

            btvl4loto.Text = "R$ " + l4v.ToString("#,##0.00");
            detalhe.ValorQuadra = l4v;

            string l3 = "0";
            foreach (string s in ValorLoto["3"])
            {
                l3 = l3 + s;
            }
            decimal l3v = decimal.Parse(l3) / 100;

            btvl3loto.Text = "R$ " + l3v.ToString("#,##0.00");
            detalhe.ValorTerno = l3v;

            detalhe.Valor = l5v + l4v + l3v;
            detalhe.ResolveValor();
            btvltotalloto.Text = "R$ " + detalhe.ValorTotal.ToString("#,##0.00");

            decimal vsel = 0;
            switch (FaixaValorLoto)
            {
                case "5":
                    vsel = l5v;
                    tvfaixaloto.Text = "Informe o valor da Quina";
                    break;
                case "4":
                    vsel = l4v;
                    tvfaixaloto.Text = "Informe o valor da Quadra";
                    break;
                case "3":
                    vsel = l3v;
                    tvfaixaloto.Text = "Informe o valor do Terno";
                    break;
            }
            if (vsel > 0)
            {
                ButtonsValorLoto["bk"].Enabled = true;
                ((ImageButton)ButtonsValorLoto["bk"]).SetImageResource(Resource.Drawable.zooapbkspaceok);
            }
            else
            {
                ButtonsValorLoto["bk"].Enabled = false;
                ((ImageButton)ButtonsValorLoto["bk"]).SetImageURI(null);
            }




        }
        private void AddDigitoValorLoto(string s)
        {
            ValorLoto[FaixaValorLoto].Add(s);
        }
        /// <summary>
        /// Reached only while backspace is enabled, that is, while the selected tier is above zero,
        /// so its list is not empty.
        /// </summary>
        private void RemoveDigitoValorLoto()
        {
            ValorLoto[FaixaValorLoto].RemoveAt(ValorLoto[FaixaValorLoto].Count - 1);
        }
        Dictionary<string, View> ButtonsValorLoto = new Dictionary<string, View>();
        List<View> ButtonsPreLoto = new List<View>();
        /// <summary>
        /// Tier the keypad edits; set back to "5" each time the step opens, through btvl5loto.
        /// </summary>
        string FaixaValorLoto = "5";
        /// <summary>
        /// Cents digit lists per tier, recreated with keys "5", "4" and "3" whenever the loto
        /// amount step opens.
        /// </summary>
        Dictionary<string, List<string>> ValorLoto = new Dictionary<string, List<string>>();
    }


}
