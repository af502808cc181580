/*
 * Runs a portrait Android screen for building a bingo bet over the released bingo draws, plus the
 * grid adapter that draws one cell per draw. OnCreate stores the activity in the static Currentx
 * field. The adapter reads the draws straight from Contexto.Ctx.ExtracoesBingo and reaches the
 * current bet through Currentx.Aposta. That means rendering a cell or tapping its buttons needs
 * the activity created and a bet in place. Cell buttons add 1, 5 or 10 cartelas to a draw, or
 * remove one, through the bet object. Each adapter refresh first asks the bet to drop invalid
 * cartelas. The right menu offers a time-limited reprint of the last bingo ticket.
 */
using System;
using Android.Content.PM;
using Android.Graphics;
using Android.Graphics.Drawables;
using Android.OS;
using Android.Views;
using Android.Widget;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Single-task launch keeps one instance. Declaring KeyboardHidden makes that configuration
    /// change reach the running activity instead of recreating it.
    /// </summary>
    [Android.App.Activity(Label = "Bingo",
        LaunchMode = Android.Content.PM.LaunchMode.SingleTask,
        ConfigurationChanges = Android.Content.PM.ConfigChanges.KeyboardHidden,
        Theme = "@style/BingoTheme",
        ScreenOrientation = Android.Content.PM.ScreenOrientation.Portrait)]
    public class EmitirBingoAct : GActivity
    {
        public ImageView ivexcluir;
        public ImageView ivfinalizar;
        public LinearLayout llcliente;
        public TextView tvcliente;
        public TextView tvvalorapagar;
        public TextView tvcartela;
        public GridView gvextracoes;
        public EmitirBingoExtracoesAdp ExtracoesAdp;
        /// <summary>
        /// Set in OnCreate and never cleared here. The adapter uses it to inflate cells and to
        /// reach the bet, so it points at the most recently created instance.
        /// </summary>
        public static EmitirBingoAct Currentx;
        /// <summary>
        /// Replaced by EmitirAposta and set to null on back press. Of the adapter's uses, only
        /// NotifyDataSetChanged checks it for null.
        /// </summary>
        public EmitirBingo Aposta;
        /// <summary>
        /// Used as the action bar background colour.
        /// </summary>
        public static Color CorHeader = Color.ParseColor("#f4c300");
        public static Color CorForeSelecionada = Color.ParseColor("#ffffff");
        public static Color CorForeNaoSelecionada = Color.ParseColor("#1f1f1f");

        protected override void OnCreate(Bundle bundle)
        {
            // Progress checkpoint for OnCreate, updated as setup advances. The generic error
            // handler reports it, so a failure message shows roughly which step was reached.
            string sLocal = "";
            try
            {
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.coordmain);
                Currentx = this;
                AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));
                AttachFloatRightMenu(GetRightMenu());
                // The bingo form is inflated into the xabllmain container of the shared coordmain
                // layout. Width and height of -1 are match_parent.
                LinearLayout llcontent = (LinearLayout)LayoutInflater.Inflate(Resource.Layout.emitiraformbingo, null);
                llcontent.LayoutParameters = new ViewGroup.LayoutParams(-1, -1);
                xabllmain.AddView(llcontent);
                SetTitulo("Bingo");
                sLocal = "a03";
                ActionBar.SetBackgroundDrawable(new ColorDrawable(CorHeader));
                sLocal = "a04";
                // With no released draws the activity is finished and a FieldAccessException is
                // thrown. This skips the remaining setup, and the matching catch below shows the
                // message as a plain toast instead of an error dialog.
                if (Contexto.Ctx.ExtracoesBingo.Count == 0)
                {
                    Finish();
                    throw new FieldAccessException("Nenhuma Extração Liberada");
                }
                sLocal = "a05";
                ivexcluir = FindViewById<ImageView>(Resource.Id.ivexcluir);
                ivfinalizar = FindViewById<ImageView>(Resource.Id.ivfinalizar);
                llcliente = FindViewById<LinearLayout>(Resource.Id.llcliente);
                tvcliente = FindViewById<TextView>(Resource.Id.tvcliente);
                tvvalorapagar = FindViewById<TextView>(Resource.Id.tvvalorapagar);
                tvcartela = FindViewById<TextView>(Resource.Id.tvcartela);
                sLocal = "a07";
                gvextracoes = FindViewById<GridView>(Resource.Id.gvextracoes);

                sLocal = "a092";

                sLocal = "a10";
                // The adapter must exist before EmitirAposta runs at the end, because EmitirAposta
                // calls NotifyDataSetChanged on it.
                ExtracoesAdp = new EmitirBingoExtracoesAdp();
                gvextracoes.Adapter = ExtracoesAdp;

                sLocal = "a11";
                // A tap anywhere on the form acts as a tap on the finalize button, but only while
                // that button is visible.
                llcontent.Click += delegate (object s, EventArgs e)
                {
                    if (ivfinalizar.Visibility == ViewStates.Visible)
                        ivfinalizar.PerformClick();
                };
                ivexcluir.Click += delegate (object s, EventArgs e)
                {
                    // "Sim" discards the current bet by starting a new one. "Não" closes the
                    // dialog and does nothing.
                    GDialog.ShowOptions(this, "Excluir Jogo", "", "Sim", () => { ExcluirAposta(); }, "Não", () => { }, "");
                };
                // Reads Aposta at click time, so it always confirms the bet that is current then.
                ivfinalizar.Click += delegate (object s, EventArgs e) { Aposta.SolicitarConfirmacaox(this); };

                sLocal = "a14";
                // The callback writes the chosen client into tvcliente. The current text is passed
                // in as the starting value.
                llcliente.Click += delegate (object s, EventArgs e) { Utils.InformarCliente(x => tvcliente.Text = x, this, tvcliente.Text); };

                sLocal = "a17";
                // The first bet is created only after every view and handler is bound.
                EmitirAposta();
            }
            catch (FieldAccessException eccd)
            {
                GToast.Show(eccd.Message, false, ToastLength.Long);
            }
            catch (Exception ex)
            {
                // Any other failure shows a toast with the checkpoint in sLocal and then an error
                // dialog.
                GToast.Show("Erro Create na:" + ex.Message + " Loc:" + sLocal, true);
                GDialog.ShowErrorx(this, ex, sLocal);
            }
        }
        protected override void OnResume()
        {
            base.OnResume();
        }
        /// <summary>
        /// Drops the bet before leaving. Currentx still references this activity afterwards.
        /// </summary>
        public override void OnBackPressed()
        {
            try
            {
                Aposta = null;
            }
            catch (Exception ex) { Utils.Nada(ex); }
            base.OnBackPressed();
        }
        protected override void OnPause()
        {
            base.OnPause();
        }
        /// <summary>
        /// Replaces the bet with a fresh one bound to this activity. The grid refresh then redraws
        /// every cell from the new bet, so per-draw counts start over.
        /// </summary>
        public void EmitirAposta()
        {
            Aposta = new EmitirBingo(this);
            ExtracoesAdp.NotifyDataSetChanged();
        }
        void ExcluirAposta()
        {
            GToast.Show("Excluir Aposta", true);
            EmitirAposta();
        }
        /// <summary>
        /// Builds the right menu with one reprint entry, then lets Contexto append the common
        /// entries to the same list.
        /// </summary>
        List<GDispatcher> GetRightMenu()
        {
            List<GDispatcher> rightMenu = new List<GDispatcher>();
            rightMenu.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.icreimpressao, "REIMPRESSAO_WF",
           () =>
           {
               SolicitarReimpressao(this);
           }));
            Contexto.Ctx.AddComumRightMenu(this, rightMenu);
            return rightMenu;
        }
        /// <summary>
        /// Static, so any GActivity can use it. Every failure in the synchronous checks ends in an
        /// error dialog titled for reprinting.
        /// </summary>
        public static void SolicitarReimpressao(GActivity act)
        {
            try
            {
                // If the last document was not a bingo ticket, the generic reprint takes over and
                // the bingo checks below are skipped.
                if (Contexto.Ctx.LoadTpUltDoc() != "bi")
                {
                    Contexto.Ctx.ReimpressaoUltimoDocumento(act);
                    return;
                }
                // The last bingo response is kept as a serialized string under "ultimabiresp". An
                // empty string means none was stored.
                string bilhetecache = Contexto.Ctx.ConfigApp.Load("ultimabiresp", "");
                if (bilhetecache == "")
                    throw new Exception("última Aposta Não Localizada");
                // Example: last document at 10:00, limit 15 minutes. At 10:20 the age is 20
                // minutes and the reprint is refused. At exactly 10:15 it is allowed, because the
                // check is strictly greater-than.
                if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos)
                    throw new Exception("Tempo para reimpressão excedido.");
                var ultreq = Utils.DeserializeFromString<BelroVan.Pcl.Dto.EmitirBingoResp>(bilhetecache);
                // The picker's choice x is passed with true to DirecionarSlip to route the cached
                // ticket. The second callback does nothing.
                ReimpressaoPicker rp = new ReimpressaoPicker(act, async x =>
                 {
                     await EmitirBingo.DirecionarSlip(act, ultreq, true, x);
                 }, x => { });
                rp.Show();
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(act, ex, "Erro Reimpressão de Aposta");
            }
        }
    }

    /// <summary>
    /// Holds no copy of the items. Count and the indexer read Contexto.Ctx.ExtracoesBingo on every
    /// call, so the grid always reflects that list's current contents.
    /// </summary>
    public class EmitirBingoExtracoesAdp : BaseAdapter<ExtracaoWorkForceAux>
    {
        public EmitirBingoExtracoesAdp()
        {

        }
        /// <summary>
        /// A draw's id is simply its position in the list.
        /// </summary>
        public override long GetItemId(int position)
        {
            return position;
        }
        public override ExtracaoWorkForceAux this[int position] => Contexto.Ctx.ExtracoesBingo[position];
        public override int Count
        {
            get { return Contexto.Ctx.ExtracoesBingo.Count; }
        }
        /// <summary>
        /// Prunes invalid cartelas from the current bet before the cells redraw. A failure there
        /// only shows a toast, and the base refresh still runs.
        /// </summary>
        public override void NotifyDataSetChanged()
        {
            try
            {
                if (EmitirBingoAct.Currentx != null)
                    if (EmitirBingoAct.Currentx.Aposta != null)
                        EmitirBingoAct.Currentx.Aposta.RemoveCartelasInvalidas();
            }
            catch (Exception ex)
            {
                GToast.Show("bi notify" + ex.Message, true);
            }
            base.NotifyDataSetChanged();
        }
        private ViewHolder GetViewHolder(View v)
        {
            return v.Tag as ViewHolder;
        }
        /// <summary>
        /// New cells are inflated and get their click handlers wired once. Recycled cells reuse the
        /// holder stored in their Tag and are only refilled with data.
        /// </summary>
        public override View GetView(int position, View cview, ViewGroup parent)
        {
            var disp = this[position];
            var isnew = cview == null;
            // disp is reassigned on every bind. The button handlers fetch the holder from
            // cview.Tag at click time, so they act on the draw the cell shows now, not the one it
            // showed when it was created.
            ViewHolder holder = isnew ? new ViewHolder() : GetViewHolder(cview);
            holder.disp = disp;
            if (isnew)
            {
                cview = EmitirBingoAct.Currentx.LayoutInflater.Inflate(Resource.Layout.emitirbingoextracoesitem, null);
                holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                // Attaching any handler, even an empty one, makes the root view clickable.
                holder.llroot.Click += delegate { };
                holder.vborder = cview.FindViewById<View>(Resource.Id.vborder);
                holder.tvdata = cview.FindViewById<TextView>(Resource.Id.tvdata);
                holder.tvhora = cview.FindViewById<TextView>(Resource.Id.tvhora);
                holder.tvnome = cview.FindViewById<TextView>(Resource.Id.tvnome);
                holder.tvlcartela = cview.FindViewById<TextView>(Resource.Id.tvlcartela);
                holder.tvvlcartela = cview.FindViewById<TextView>(Resource.Id.tvvlcartela);
                holder.tvlquadra = cview.FindViewById<TextView>(Resource.Id.tvlquadra);
                holder.tvvlquadra = cview.FindViewById<TextView>(Resource.Id.tvvlquadra);
                holder.tvllinha = cview.FindViewById<TextView>(Resource.Id.tvllinha);
                holder.tvvllinha = cview.FindViewById<TextView>(Resource.Id.tvvllinha);
                holder.tvlbingo = cview.FindViewById<TextView>(Resource.Id.tvlbingo);
                holder.tvvlbingo = cview.FindViewById<TextView>(Resource.Id.tvvlbingo);
                holder.tvltotal = cview.FindViewById<TextView>(Resource.Id.tvltotal);
                holder.tvvltotal = cview.FindViewById<TextView>(Resource.Id.tvvltotal);
                holder.llacumulado1 = cview.FindViewById<LinearLayout>(Resource.Id.llacumulado1);
                holder.tvlacumulado1 = cview.FindViewById<TextView>(Resource.Id.tvlacumulado1);
                holder.tvvlacumulado1 = cview.FindViewById<TextView>(Resource.Id.tvvlacumulado1);
                holder.tvqtacumulado1 = cview.FindViewById<TextView>(Resource.Id.tvqtacumulado1);
                holder.llacumulado2 = cview.FindViewById<LinearLayout>(Resource.Id.llacumulado2);
                holder.tvlacumulado2 = cview.FindViewById<TextView>(Resource.Id.tvlacumulado2);
                holder.tvvlacumulado2 = cview.FindViewById<TextView>(Resource.Id.tvvlacumulado2);
                holder.tvqtacumulado2 = cview.FindViewById<TextView>(Resource.Id.tvqtacumulado2);
                holder.tvlqt = cview.FindViewById<TextView>(Resource.Id.tvlqt);
                holder.tvvlqt = cview.FindViewById<TextView>(Resource.Id.tvvlqt);
                holder.flb1 = cview.FindViewById<FrameLayout>(Resource.Id.flb1);
                holder.tvb1 = cview.FindViewById<TextView>(Resource.Id.tvb1);
                // The first three buttons add 1, 5 and 10 cartelas to this cell's draw. The fourth
                // removes cartelas from it.
                holder.flb1.Click += delegate { EmitirBingoAct.Currentx.Aposta.AddCartela(GetViewHolder(cview).disp, 1); };
                holder.flb2 = cview.FindViewById<FrameLayout>(Resource.Id.flb2);
                holder.tvb2 = cview.FindViewById<TextView>(Resource.Id.tvb2);
                holder.flb2.Click += delegate { EmitirBingoAct.Currentx.Aposta.AddCartela(GetViewHolder(cview).disp, 5); };
                holder.flb3 = cview.FindViewById<FrameLayout>(Resource.Id.flb3);
                holder.tvb3 = cview.FindViewById<TextView>(Resource.Id.tvb3);
                holder.flb3.Click += delegate { EmitirBingoAct.Currentx.Aposta.AddCartela(GetViewHolder(cview).disp, 10); };
                holder.flb4 = cview.FindViewById<FrameLayout>(Resource.Id.flb4);
                holder.tvb4 = cview.FindViewById<TextView>(Resource.Id.tvb4);
                holder.flb4.Click += delegate { EmitirBingoAct.Currentx.Aposta.RemoveCartela(GetViewHolder(cview).disp); };
            }
            // disp.Bg holds JSON with "rodada" and "sala" sections. It is parsed again on each
            // bind.
            var bi = JObject.Parse(disp.Bg);
            Rodada rod = EmitirBingoAct.Currentx.Aposta.GetRodada(disp);

            holder.tvdata.Text = disp.DL.ToString("dd/MM");
            holder.tvhora.Text = disp.DL.ToString("HH:mm");
            holder.tvnome.Text = disp.No;

            holder.tvvlcartela.Text = bi["rodada"]["numValorCartela"].ToObject<decimal>().ToString("#,##0.00");
            holder.tvvlcartela.Visibility = Utils.ViewStateTrueVisibleFalseGone(bi["rodada"]["numValorExibicaoQuadra"].ToObject<decimal>() > 0);
            holder.tvlcartela.Visibility = holder.tvvlcartela.Visibility;

            holder.tvvlquadra.Text = bi["rodada"]["numValorExibicaoQuadra"].ToObject<decimal>().ToString("#,##0.00");
            // Each prize value shows only when it is above zero, and its label copies the value's
            // visibility. Gone also frees the layout space. Example: numValorExibicaoLinha of 0
            // hides both linha views.
            holder.tvvllinha.Visibility = Utils.ViewStateTrueVisibleFalseGone(bi["rodada"]["numValorExibicaoLinha"].ToObject<decimal>() > 0);
            holder.tvllinha.Visibility = holder.tvvllinha.Visibility;
            holder.tvvllinha.Text = bi["rodada"]["numValorExibicaoLinha"].ToObject<decimal>().ToString("#,##0.00");
            holder.tvvlbingo.Visibility = Utils.ViewStateTrueVisibleFalseGone(bi["rodada"]["numValorExibicaoBingo"].ToObject<decimal>() > 0);
            holder.tvlbingo.Visibility = holder.tvvlbingo.Visibility;
            holder.tvvlbingo.Text = bi["rodada"]["numValorExibicaoBingo"].ToObject<decimal>().ToString("#,##0.00");
            holder.tvvltotal.Visibility = Utils.ViewStateTrueVisibleFalseGone(bi["rodada"]["numValorPremiacaoInicial"].ToObject<decimal>() > 0);
            holder.tvltotal.Visibility = holder.tvvltotal.Visibility;
            holder.tvvltotal.Text = bi["rodada"]["numValorPremiacaoInicial"].ToObject<decimal>().ToString("#,##0.00");
            // Both jackpot rows are reset to Gone on every bind. Without this, a recycled cell
            // could keep showing rows from an earlier draw.
            holder.llacumulado1.Visibility = ViewStates.Gone;
            holder.llacumulado2.Visibility = ViewStates.Gone;
            if (bi["sala"]["modeloJackpots"] != null)
            {
                JArray jarr = (JArray)bi["sala"]["modeloJackpots"];
                int contarmax = 0;
                // Only jackpots with a value above zero are counted, and a null value compares as
                // false. The first two fill rows 1 and 2, and any more are ignored. Example:
                // values 0, 50, 20, 10 put 50 in row 1 and 20 in row 2. The ball count uses "00",
                // so 7 shows as "07".
                foreach (var ine in jarr)
                {
                    if (ine["numValorPremioExibicao"].ToObject<decimal?>() > 0)
                    {
                        contarmax++;
                        switch (contarmax)
                        {
                            case 1:
                                holder.llacumulado1.Visibility = ViewStates.Visible;
                                holder.tvlacumulado1.Text = ine["vchNome"].ToString() + ": ";
                                holder.tvvlacumulado1.Text = ine["numValorPremioExibicao"].ToObject<decimal>().ToString("#,##0.00");
                                holder.tvqtacumulado1.Text = ine["intQtdAtualBolas"].ToObject<int>().ToString("00");
                                break;
                            case 2:
                                holder.llacumulado2.Visibility = ViewStates.Visible;
                                holder.tvlacumulado2.Text = ine["vchNome"].ToString() + ": ";
                                holder.tvvlacumulado2.Text = ine["numValorPremioExibicao"].ToObject<decimal>().ToString("#,##0.00");
                                holder.tvqtacumulado2.Text = ine["intQtdAtualBolas"].ToObject<int>().ToString("00");
                                break;
                        }
                    }
                }
            }
            // With no round for this draw in the bet, removal is disabled and the count shows 0.
            // Otherwise the label switches to singular only for exactly one cartela.
            if (rod == null)
            {
                holder.flb4.Enabled = false;
                holder.tvvlqt.Text = "0";
                holder.tvlqt.Text = "Cartelas";
            }
            else
            {
                holder.flb4.Enabled = true;
                holder.tvvlqt.Text = rod.QtCartelas.ToString();
                holder.tvlqt.Text = rod.QtCartelas == 1 ? "Cartela" : "Cartelas"; ;
            }
            // Stores the holder on the view so the next recycle and the click handlers can find
            // it.
            cview.Tag = holder;
            return cview;
        }

        /// <summary>
        /// Derives from Java.Lang.Object so an instance can be stored in an Android View.Tag.
        /// </summary>
        private class ViewHolder : Java.Lang.Object
        {
            public ExtracaoWorkForceAux disp;
            public LinearLayout llroot;
            public View vborder;
            public TextView tvdata;
            public TextView tvhora;
            public TextView tvnome;
            public TextView tvlcartela;
            public TextView tvvlcartela;
            public TextView tvlquadra;
            public TextView tvvlquadra;
            public TextView tvllinha;
            public TextView tvvllinha;
            public TextView tvlbingo;
            public TextView tvvlbingo;
            public TextView tvltotal;
            public TextView tvvltotal;
            public LinearLayout llacumulado1;
            public TextView tvlacumulado1;
            public TextView tvvlacumulado1;
            public TextView tvqtacumulado1;
            public LinearLayout llacumulado2;
            public TextView tvlacumulado2;
            public TextView tvvlacumulado2;
            public TextView tvqtacumulado2;
            public TextView tvlqt;
            public TextView tvvlqt;
            public FrameLayout flb1;
            public TextView tvb1;
            public FrameLayout flb2;
            public TextView tvb2;
            public FrameLayout flb3;
            public TextView tvb3;
            public FrameLayout flb4;
            public TextView tvb4;
        }
    }
}
