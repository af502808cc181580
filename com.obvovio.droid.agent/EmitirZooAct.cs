/*
 * Runs the Android screen where a JB bet is built, edited and submitted, keeping the bet being
 * edited in Aposta and wiring the header, toolbar icons and right menu to the actions on it. The
 * static Current field links the two classes: EmitirZooDetalheItemAdp keeps no list of its own and
 * reads EmitirZooAct.Current.Aposta.Detalhes, so OnCreate sets Current before it creates any
 * adapter. CriarAposta starts a bet and opens the modality picker from AddDetalhe, whose choice
 * goes to EmitirZooEditarDetalhe. Finalizar drops extractions that any detail rejects, checks
 * counts and per-detail validation, then hands the bet to SolicitarConfirmacaox.
 * SolicitarReimpressao reprints the last saved JB response if it is still within the allowed
 * minutes.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Graphics;
using Android.Graphics.Drawables;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;



namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Portrait is fixed, and KeyboardHidden is declared in ConfigurationChanges, so that change
    /// goes to OnConfigurationChanged instead of recreating the activity.
    /// </summary>
    [Activity(Label = "", ConfigurationChanges = ConfigChanges.KeyboardHidden, Theme = "@style/ZooTheme", ScreenOrientation = ScreenOrientation.Portrait)]
    public class EmitirZooAct : GActivity
    {
        /// <summary>
        /// Set in OnCreate to the running instance. The detail adapter and its row handlers reach
        /// the bet through it, so a newer instance replaces it and the adapter then reads that
        /// instance's bet.
        /// </summary>
        public static EmitirZooAct Current;

        /// <summary>
        /// Applied to the ActionBar background in OnCreate.
        /// </summary>
        public static Color CorHeader = Color.ParseColor("#f1612c");
        public static Color CorForeSelecionado = Color.ParseColor("#ffffff");
        public static Color CorForeNaoSelecionado = Color.ParseColor("#1f1f1f");

        public TextView tvtitulox;

        public ImageView ivadicionar;
        public ImageView ivfinalizar;
        public ImageView ivexcluir;
        public ImageView ivrecuperarx;

        public LinearLayout llheader;
        public LinearLayout llcliente;
        public TextView tvcliente;
        public LinearLayout llqtjogos;
        public TextView tvqtjogos;
        public LinearLayout llqtextracoes;
        public TextView tvqtextracoes;
        public LinearLayout llvalorapagar;
        public TextView tvvalorapagar;

        public ListView lvdetalhes;
        public EmitirZooDetalheItemAdp adpdetalhes;

        public GridView gvextracoes;
        public ZooSelecionarExtracaoAdp adpextracoes;

        public List<ZooGrupo> Grupos;

        /// <summary>
        /// Replaced by a new EmitirZoo in CriarAposta, both at startup and when the user discards
        /// the current bet.
        /// </summary>
        public EmitirZoo Aposta;


        protected override void OnCreate(Bundle bundle)
        {
            // Set to a new marker before each stage, so the catch message shows how far creation
            // got. For example, "Loc:a05" means the failure happened while the groups were
            // loading.
            string sloc = "a";

            try
            {
                sloc = "a01";
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.emitirzooact);

                // Assigned before CriarAposta and before the adapters are built, because
                // EmitirZooDetalheItemAdp reads Current.Aposta for its count and its items.
                Current = this;

                SetTitulo(Contexto.Ctx.TituloProdutoJB());

                sloc = "a02";
                AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));
                AttachFloatRightMenu(GetRightMenu());

                sloc = "a03";
                // Inflated with no parent, given MatchParent parameters, then added to the
                // xabllmain container that the base activity provides.
                var ll = (LinearLayout)this.LayoutInflater.Inflate(Resource.Layout.act_prod_header, null);

                ll.LayoutParameters = new ViewGroup.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.MatchParent);
                xabllmain.AddView(ll);

                sloc = "a04a"; ActionBar.SetBackgroundDrawable(new ColorDrawable(CorHeader));

                sloc = "a05";
                this.Grupos = ZooGrupo.LoadGrupos(true);

                sloc = "a06";

                this.tvtitulox = FindViewById<TextView>(Resource.Id.tvtittvtitulox);
                this.tvtitulox.Text = Contexto.Ctx.TituloProdutoJB();
                this.ivadicionar = FindViewById<ImageView>(Resource.Id.iv_adicionar);
                this.ivfinalizar = FindViewById<ImageView>(Resource.Id.iv_finalizar);
                this.ivexcluir = FindViewById<ImageView>(Resource.Id.iv_excluir);
                this.ivrecuperarx = FindViewById<ImageView>(Resource.Id.iv_recover);

                sloc = "a07";

                this.llheader = FindViewById<LinearLayout>(Resource.Id.ll_header);
                this.llcliente = FindViewById<LinearLayout>(Resource.Id.ll_nomeapostador);
                this.tvcliente = FindViewById<TextView>(Resource.Id.tv_nomeapostador);
                this.llqtjogos = FindViewById<LinearLayout>(Resource.Id.ll_qtjogos);
                this.tvqtjogos = FindViewById<TextView>(Resource.Id.tv_qtjogos);
                this.llqtextracoes = FindViewById<LinearLayout>(Resource.Id.ll_qtsorteios);
                this.tvqtextracoes = FindViewById<TextView>(Resource.Id.tv_qtsorteios);
                this.llvalorapagar = FindViewById<LinearLayout>(Resource.Id.ll_valorapagar);
                this.tvvalorapagar = FindViewById<TextView>(Resource.Id.tv_valorapagar);

                sloc = "a08";

                this.lvdetalhes = (ListView)FindViewById(Resource.Id.lv_detalhes);
                this.gvextracoes = (GridView)FindViewById(Resource.Id.gv_extracoes);


                // A tap anywhere on the header acts as the finalize icon, but only while that icon
                // is visible.
                ll.Click += delegate
                {
                    if (ivfinalizar.Visibility == ViewStates.Visible)
                        ivfinalizar.PerformClick();
                };

                sloc = "a10";
                this.ivadicionar.Click += delegate
                {
                    this.AddDetalhe();
                };

                sloc = "a11";
                this.ivfinalizar.Click += delegate
                {
                    this.Finalizar();
                };

                sloc = "a12";
                this.ivexcluir.Click += delegate
                {
                    // Only "Sim" discards the bet, and "Não" closes the dialog with no effect.
                    GDialog.ShowOptions("Excluir Jogo", "", "Sim", () =>
                    {
                        this.AbandonarAposta();
                    }, "Não", () =>
                    {
                    });
                };

                sloc = "a13";
                this.ivrecuperarx.Click += delegate
                {
                    // The recovery call gets the JB type and whatever client name the header shows
                    // at that moment.
                    com.obvovio.droid.agent.Aposta.RecuperarAposta(this, TipoAposta.ENTipo.JB, this.tvcliente.Text);
                };

                sloc = "a14";
                this.llcliente.Click += delegate
                {
                    // The current name is passed in as the starting value, and the callback writes
                    // the name that was entered back into the header.
                    Utils.InformarCliente(x =>
                    {
                        this.tvcliente.Text = x;
                    }, this, this.tvcliente.Text);
                };

                // The job-count, extraction-count and amount boxes all act as shortcuts to the add
                // icon.
                this.llqtjogos.Click += delegate
                {
                    this.ivadicionar.PerformClick();
                };
                this.llqtextracoes.Click += delegate
                {
                    this.ivadicionar.PerformClick();
                };
                this.llvalorapagar.Click += delegate
                {
                    this.ivadicionar.PerformClick();
                };

                sloc = "a18";
                // This runs before adpdetalhes exists, so the null-conditional refresh in
                // CriarAposta does nothing here. The modality picker still opens at once.
                this.CriarAposta();

                sloc = "a19";
                // Both adapters are attached only after the bet exists, since the detail adapter's
                // Count reads Aposta.Detalhes.
                this.adpdetalhes = new EmitirZooDetalheItemAdp();
                this.lvdetalhes.Adapter = this.adpdetalhes;

                sloc = "a20";
                this.adpextracoes = new ZooSelecionarExtracaoAdp();
                this.gvextracoes.Adapter = this.adpextracoes;

                sloc = "a21";
                this.ConfiguraOrientacao();

                sloc = "a99";
            }
            catch (Exception ex)
            {
                // Creation errors are reported twice, as a toast and as an error dialog, and both
                // carry the last sloc marker.
                GToast.Show("Erro Create na:" + ex.Message + " Loc:" + sloc, true);
                GDialog.ShowErrorx(this, ex, "Erro Create na:" + ex.Message + " Loc:" + sloc);
            }
        }

        protected override void OnResume()
        {
            base.OnResume();
        }
        protected override void OnPause()
        {
            base.OnPause();
        }

        /// <summary>
        /// Vertical orientation is applied again after each configuration change the activity
        /// handles itself.
        /// </summary>
        public override void OnConfigurationChanged(Android.Content.Res.Configuration newConfig)
        {
            base.OnConfigurationChanged(newConfig);
            ConfiguraOrientacao();
        }

        public override void OnBackPressed()
        {
            base.OnBackPressed();
        }

        void ConfiguraOrientacao()
        {
            this.OrientacaoVerticalTrue();
        }

        /// <summary>
        /// Discarding a bet through AbandonarAposta also comes here, so the user is asked for a new
        /// first detail straight away. The list is refreshed before the picker opens.
        /// </summary>
        public void CriarAposta()
        {
            this.Aposta = new EmitirZoo();
            this.adpdetalhes?.NotifyDataSetChanged();

            this.AddDetalhe();
        }

        void AbandonarAposta()
        {
            this.CriarAposta();
        }

        /// <summary>
        /// Builds a GDialog that holds a grid of modalities. Tapping one builds an
        /// EmitirZooDetalheAux from it and passes it to EmitirZooEditarDetalhe with true; the
        /// adapter's edit path passes false.
        /// </summary>
        public void AddDetalhe()
        {
            string sloc = "a";

            try
            {
                GDialog gd = new GDialog(this);

                sloc = "a1";
                var v = this.LayoutInflater.Inflate(Resource.Layout.zooselmodalidadeiconesgrid, null);
                LinearLayout ll = v.FindViewById<LinearLayout>(Resource.Id.ll_principal);
                GridView gv = v.FindViewById<GridView>(Resource.Id.gv_icones);

                sloc = "a2";
                // The adapter gets the same grid that gv already holds, because it is looked up
                // again by the same id.
                var adpdet = new ZooSelecionarModalidadeAdp(v.FindViewById<GridView>(Resource.Id.gv_icones));
                sloc = "a2a";
                gv.Adapter = adpdet;
                sloc = "a2b";
                gv.ItemClick += delegate(object s, AdapterView.ItemClickEventArgs e)
                {
                    var opt = adpdet.itens[e.Position];
                    if (adpdet.itens.FirstOrDefault(a => a.ModalidadeZooId == opt.ModalidadeZooId) != null)
                    {
                        // The picker is dismissed only after the detail and the editor are built.
                        // If either throws, the picker stays open and the message asks for a
                        // different modality.
                        try
                        {
                            var detaux = EmitirZooDetalheAux.Criar(opt);

                            EmitirZooEditarDetalhe ed = new EmitirZooEditarDetalhe(this, detaux, true);

                            gd.Dismiss();
                        }
                        catch (Exception ex)
                        {
                            GDialog.ShowErrorx(ex, "Erro adicionando modalidade\nTente outra modalidade.");
                        }
                    }
                };

                sloc = "a3";
                gd.SetContentView(v);
                gd.SetCanceledOnTouchOutside(true);
                // In Android, -2 passed to Window.SetLayout is WrapContent, so after Show places
                // the dialog at the sizes from the Utils helpers, the window shrinks to fit its
                // content.
                gd.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(94), Utils.PxHeightTela(96));
                gd.Window.SetLayout(-2, -2);

                sloc = "99";
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(this, ex, "Erro:" + sloc);
            }
        }


        /// <summary>
        /// True only when the logged-in user's UsuarioId is exactly 3.
        /// </summary>
        public bool IsTestex()
        {
            return Contexto.Ctx.AuthResp.Identidade.UsuarioId == 3;
        }

        public void Finalizar()
        {
            // Taps are ignored while the static Aposta.Ocupado flag is set.
            if (com.obvovio.droid.agent.Aposta.Ocupado) return;

            string sloc = "00";
            try
            {
                // For each detail, any extraction that the detail rejects (a non-empty message) is
                // removed and the message is toasted. The snapshot array is taken again for each
                // detail, so later details see the list that is left. For example, with
                // extractions A, B and C, if detail 1 rejects B, detail 2 checks only A and C.
                foreach (var det in Aposta.Detalhes)
                {
                    var extsaux = this.Aposta.Extracoes.ToArray();
                    foreach (var ext in extsaux)
                    {
                        if (det.ExtracaoValidaParaAModalidade(ext) != "")
                        {
                            GToast.Show("Retirando " + det.ExtracaoValidaParaAModalidade(ext), true);
                            // Removes the first extraction whose EI matches. Enumerating the
                            // snapshot, not Extracoes itself, lets the list change during the
                            // loop.
                            Aposta.Extracoes.Remove(Aposta.Extracoes.FirstOrDefault(x => x.EI == ext.EI));
                        }
                    }
                }

                if (this.Aposta.Detalhes.Count == 0)
                    throw new Exception("Informe ao menos 1 número.");

                // This runs after pruning, so if pruning removed every extraction the user gets
                // this message. Both throws end in the catch with sloc "00".
                if (this.Aposta.Extracoes.Count == 0)
                    throw new Exception("Informe ao menos 1 extração.");

                // The first detail whose Validacao returns text stops finalization. Both dialog
                // buttons do nothing, so the user has to edit or delete that detail before trying
                // again.
                foreach (var det in this.Aposta.Detalhes)
                {
                    string merr = det.Validacao();

                    if (merr != "")
                    {
                        GDialog.ShowOptions("Favor corrigir ou excluir " + det.GetLabel() + Environment.NewLine + merr, "", "Sim", () =>
                        {

                        }, "Não", () =>
                        {

                        }, "", null, 0, 0, false);
                        return;
                    }
                }

                sloc = "02";
                // Confirmation and sending are left to the bet itself. An exception from it is
                // reported with sloc "02".
                this.Aposta.SolicitarConfirmacaox(this);
                sloc = "99";



            }
            catch (Exception Err)
            {
                GDialog.ShowErrorx(this, Err, "Erro Enviando Aposta (" + sloc + ")");
            }
        }

        /// <summary>
        /// Three entries specific to this screen come first, then AddComumRightMenu appends the
        /// shared ones to the same list.
        /// </summary>
        List<GDispatcher> GetRightMenu()
        {
            List<GDispatcher> rmenu = new List<GDispatcher>();

            // Only this entry passes the extra true argument to GDispatcher.
            rmenu.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.frimpressaooff, "REIMPRESSAO_WF", () =>
            {
                EmitirZooAct.SolicitarReimpressao(this);
            }, null, true));

            rmenu.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Tabela " + Contexto.Ctx.TituloProdutoJB().ToUpper(), Resource.Drawable.tabelaoff, "", () =>
            {
                Utils.ShowActivity(this, typeof(ConsultaTabelaZooAct));
            }, null));

            rmenu.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Consultar Resultados", Resource.Drawable.frresultadoofif, "CONSULTARESULTADOS_WF", () =>
            {
                  Resultado.ConsultarResultadosGeral(this, BelroVan.Pcl.Dto.TipoAposta.ENTipo.JB);
            }, null));

            Contexto.Ctx.AddComumRightMenu(this, rmenu);


            return rmenu;
        }


        /// <summary>
        /// Static and typed on GActivity, so any activity can call it. When the last document type
        /// is not "jb", the generic reprint of the last document runs instead.
        /// </summary>
        public static void SolicitarReimpressao(GActivity act)
        {
            try
            {
                if (Contexto.Ctx.LoadTpUltDoc() != "jb")
                {
                    Contexto.Ctx.ReimpressaoUltimoDocumento(act);
                    return;
                }

                string ultapos = Contexto.Ctx.ConfigApp.Load("ultimazooresp", "", true);
                if (ultapos == "")
                    throw new Exception("Última Aposta Não Localizada");

                // Compares the minutes since the last document with the configured limit. For
                // example, with a limit of 10 and a document from 12.5 minutes ago, 12.5 > 10 and
                // the reprint is refused.
                if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos)
                    throw new Exception("Tempo para reimpressão excedido.");

                // Deserialized before the dialog is shown, so a saved response that cannot be read
                // is reported by the catch below.
                var ultreq = Utils.DeserializeFromString<EmitirZooResp>(ultapos);

                List<string> motivos = new List<string>();
                motivos.Add("Falha Impressão");
                motivos.Add("Outros");
                // The default matches the item checked at index 0. The single-choice handler
                // rewrites this captured variable, and the positive button passes its latest
                // value.
                string motivo = motivos[0];

                var msg = new Android.App.AlertDialog.Builder(act);
                msg.SetTitle("Reimpressão");
                msg.SetSingleChoiceItems(motivos.ToArray(), 0, delegate(object x, DialogClickEventArgs z)
                {
                    motivo = motivos[z.Which];
                });
                msg.SetPositiveButton("Reimprimir", async delegate(object x, DialogClickEventArgs z)
                {
                    // Sends the stored response again with the true flag and the chosen reason.
                    await EmitirZoo.DirecionarSlip(act, ultreq, true, motivo);
                });
                msg.SetNegativeButton("Fechar", delegate
                {
                });
                msg.Show();
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(ex, "Erro Reimpressão de Aposta" + Environment.NewLine + ex.Message);
            }
        }
    }

    /// <summary>
    /// Keeps no data of its own. Count and the indexer go through
    /// EmitirZooAct.Current.Aposta.Detalhes, so Current and its Aposta must be set before the list
    /// asks for rows. The item id is the position.
    /// </summary>
    public class EmitirZooDetalheItemAdp : BaseAdapter<EmitirZooDetalheAux>
    {
        public EmitirZooDetalheItemAdp()
        {
        }

        public override int Count
        {
            get { return EmitirZooAct.Current.Aposta.Detalhes.Count; }
        }

        public override EmitirZooDetalheAux this[int position]
        {
            get { return EmitirZooAct.Current.Aposta.Detalhes[position]; }

        }

        public override long GetItemId(int position)
        {
            return position;
        }

        /// <summary>
        /// A new row is inflated on every call and the passed view is replaced. Handlers and
        /// visibility therefore start from the layout's defaults each time.
        /// </summary>
        public override Android.Views.View GetView(int position, Android.Views.View cview, Android.Views.ViewGroup parent)
        {
            string sloc = "a01";
            try
            {
                sloc = "a02";
                var det = this[position];

                sloc = "a03";
                cview = EmitirZooAct.Current.LayoutInflater.Inflate(Resource.Layout.emitirzoodetalheitem, null);

                sloc = "a04b";

                
                sloc = "a06";
                // The tap handler captures this row's detail. A vale can only be deleted. A detail
                // that vales point to can only be deleted, and its vales go first. Any other
                // detail opens the editor in edit mode.
                cview.FindViewById<LinearLayout>(Resource.Id.ll_detalheitem).Click += delegate
                {
                    if (det.IsVale())
                    {
                        GToast.Show("Edição não permitida-Modalidade associada a outra.", true);

                        GDialog.ShowOptions("Excluir este número", Contexto.Ctx.TituloProdutoJB(), "Sim", () =>
                        {
                            EmitirZooAct.Current.Aposta.RemoveDetalhe(det);

                        }, "Não", () =>
                        {

                        });
                        return;
                    }

                    if (det.IsPaiDeVale())
                    {
                        GToast.Show("Edição não permitida-Existem modalidades associadas.", true);

                        GDialog.ShowOptions("Excluir este número", Contexto.Ctx.TituloProdutoJB(), "Sim", () =>
                        {
                            // The linked vales are removed before the parent detail is.
                            var lst = det.GetValesAssociados();

                            foreach (var ass in lst)
                            {
                                EmitirZooAct.Current.Aposta.RemoveDetalhe(ass);
                            }

                            EmitirZooAct.Current.Aposta.RemoveDetalhe(det);

                        }, "Não", () =>
                        {

                        });
                        return;
                    }

                    EmitirZooEditarDetalhe ed = new EmitirZooEditarDetalhe(EmitirZooAct.Current, det, false);
                };


                sloc = "a10";
                // Joins the job/vale label, the modality's abbreviation and name, and the race and
                // complement labels, with single spaces and " - " between the abbreviation and the
                // name.
                string lhead = det.GetLabelJogoVale() + " " + det.Modalidade.Sigla + " - " + det.Modalidade.Nome + " " + ModalidadeZoo.GetCorridasLabel(det.ModalidadeZooId, det.Corridas) + " " + ModalidadeZoo.GetComplementoLabel(det.ModalidadeZooId, det.Complemento);

                cview.FindViewById<TextView>(Resource.Id.tv_detalheitem_txt).Text = lhead;
                sloc = "a10b";

                sloc = "a10c";
                // "#,##0.00" prints 1234.5 as 1,234.50, with separators taken from the current
                // culture.
                cview.FindViewById<TextView>(Resource.Id.tv_detalheitem_valor).Text = det.ValorTotal.ToString("#,##0.00");

                sloc = "a10d";
                // The selection appears for a game detail, or for any detail when the agent's
                // table has DetalhaVale set. Otherwise it is made Invisible, so its space in the
                // row remains.
                if (det.IsJogo() || Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.DetalhaVale)
                {
                    sloc = "a10e";
                    cview.FindViewById<TextView>(Resource.Id.tv_detalheitem_selecao).Text = ModalidadeZoo.GetSelecao2View(ModalidadeZoo.GetString2Selecao(det.Selecao), det.ModalidadeZooId, 46, true, "");
                }
                else
                {
                    sloc = "a10f";
                    cview.FindViewById<TextView>(Resource.Id.tv_detalheitem_selecao).Visibility = ViewStates.Invisible;
                }

                sloc = "a10g";
                // The fraction line appears only for one LoginId and is set to Gone for everyone
                // else, so it takes no space.
                if (Contexto.Ctx.AuthResp.Identidade.LoginId == "33333")
                {
                    cview.FindViewById<TextView>(Resource.Id.tv_detalheitem_testefracao).Text = "TESTE->Qt Frc:" + det.QtFracao.ToString("###,###,##0") + "  Vl Frc:" + det.ValorFracao.ToString("#,##0.00000");
                    cview.FindViewById<TextView>(Resource.Id.tv_detalheitem_testefracao).Visibility = ViewStates.Visible;
                }
                else
                    cview.FindViewById<TextView>(Resource.Id.tv_detalheitem_testefracao).Visibility = ViewStates.Gone;


                //labels pules de quina, quadra e terno
                if (det.ModalidadeZooId == ModalidadeZoo.ENModalidadeZoo.QUIG)
                {
                    // For QUIG the row hides the single total and shows separate terno, quadra and
                    // quina blocks instead.
                    cview.FindViewById<TextView>(Resource.Id.tv_detalheitem_valor).Visibility = ViewStates.Invisible; //esconder o valor total do jogo.

                    // Each block is shown only when its amount is above zero. Because the row is
                    // freshly inflated, a block with no such amount keeps the visibility set in
                    // the layout.
                    if (det.ValorTerno > 0)
                    {
                        cview.FindViewById<TextView>(Resource.Id.tv_detalheitem_terno_title).Text = "Valor Terno";
                        cview.FindViewById<TextView>(Resource.Id.tv_detalheitem_terno).Text = det.ValorTerno.ToString("#,##0.00");
                        cview.FindViewById<LinearLayout>(Resource.Id.ll_detalheitem_terno).Visibility = ViewStates.Visible;
                    }

                    if (det.ValorQuadra > 0)
                    {
                        cview.FindViewById<TextView>(Resource.Id.tv_detalheitem_quadra_title).Text = "Valor Quadra";
                        cview.FindViewById<TextView>(Resource.Id.tv_detalheitem_quadra).Text = det.ValorQuadra.ToString("#,##0.00");
                        cview.FindViewById<LinearLayout>(Resource.Id.ll_detalheitem_quadra).Visibility = ViewStates.Visible;
                    }

                    if (det.ValorQuina > 0)
                    {
                        cview.FindViewById<TextView>(Resource.Id.tv_detalheitem_quina_title).Text = "Valor Quina";
                        cview.FindViewById<TextView>(Resource.Id.tv_detalheitem_quina).Text = det.ValorQuina.ToString("#,##0.00");
                        cview.FindViewById<LinearLayout>(Resource.Id.ll_detalheitem_quina).Visibility = ViewStates.Visible;
                    }
                }

                sloc = "a99";
            }
            catch (Exception ex)
            {
                // Errors are only toasted with the sloc marker. The row is still returned: the
                // partly filled one, or the view passed in if inflation itself failed.
                GToast.Show("Erro Loadx " + ex.Message + " " + sloc, true);
            }
            return cview;
        }
    }
}
