/*
 * Binds a bolão's events to list rows where the user enters a score for each event. Each row shows
 * date, time, factor, home and away names and the score held in the item's Aposta, with plus and
 * minus buttons tagged with the event's EI. A click parses that tag and calls CliquePlacar, which
 * changes the matching item through SetPlacar and then UpdateUi; UpdateUi shows or hides four
 * score frames and redraws the list. The parameterless constructor gives a read-only list with the
 * buttons hidden, the four-frame constructor an editing list.
 */
using System;
using System.Linq;
using System.Collections.Generic;

using Android.App;
using Android.Content;
using Android.Graphics;
using Android.Views;
using Android.Widget;
using com.obvovio.droid.agent;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    public class EmitirBolaoEventosAdp : BaseAdapter<BolaoEventoWorkForceAux>
    {
        List<BolaoEventoWorkForceAux> pItens = new List<BolaoEventoWorkForceAux>();
        /// <summary>
        /// Replacing the list recomputes FatorVisibility: visible when any item has Ft other than
        /// 1, else invisible. Factors 1, 1, 2 make it visible, and only the third row shows
        /// "Fator:2".
        /// </summary>
        public List<BolaoEventoWorkForceAux> Itens
        {
            get { return pItens; }
            set
            {
                pItens = value;
                FatorVisibility = Utils.ViewStateTrueVisibleFalseInvisible(Itens.Where(x => x.Ft != 1).ToList().Count > 0);
            }
        }
        /// <summary>
        /// Public so callers can change them after construction; Inicializar sets participant icons
        /// Gone and the statistics states Visible.
        /// </summary>
        public ViewStates ParticipanteIconeVisibility = ViewStates.Gone;
        public ViewStates EstatisticaVisibility = ViewStates.Gone;
        public ViewStates EstatisticaNaoVisibilityPM = ViewStates.Gone;
        public ViewStates FatorVisibility = ViewStates.Gone;
        /// <summary>
        /// True in editing mode, where rows keep plus and minus buttons and header text.
        /// </summary>
        bool Editando = true;
        /// <summary>
        /// Score frames named by home then away goals (fl1x0 is home 1, away 0); only the editing
        /// constructor sets them, and UpdateUi uses them, so UpdateUi and every call reaching it
        /// belong to that mode.
        /// </summary>
        FrameLayout fl0x0, fl1x0, fl0x1, fl1x1;

        public EmitirBolaoEventosAdp()
        {
            Editando = false;
            Inicializar();
        }

        public EmitirBolaoEventosAdp(FrameLayout fl0x0, FrameLayout fl1x0, FrameLayout fl0x1, FrameLayout fl1x1)
        {
            Editando = true;
            this.fl0x0 = fl0x0;
            this.fl1x0 = fl1x0;
            this.fl0x1 = fl0x1;
            this.fl1x1 = fl1x1;
            Inicializar();
        }

        private void Inicializar()
        {
            ParticipanteIconeVisibility = ViewStates.Gone;
            EstatisticaVisibility = ViewStates.Visible;
            EstatisticaNaoVisibilityPM = ViewStates.Visible;

        }

        public override int Count
        {
            get { return Itens.Count(); }
        }

        public override BolaoEventoWorkForceAux this[int position]
        {
            get { return Itens[position]; }
        }

        public override long GetItemId(int position)
        {
            return position;
        }

        /// <summary>
        /// Derives from Java.Lang.Object so it can be stored in a view's Tag.
        /// </summary>
        private class BolaoEventoViewHolder : Java.Lang.Object
        {
            public LinearLayout llheader;

            public TextView tvheader;
            public TextView tvdata;
            public TextView tvhora;
            public TextView tvfator;

            public TextView tvcasa;
            public ImageView ivcasa;
            public ImageView ivcasamais;
            public ImageView ivcasamenos;
            public TextView tvresultadocasa;

            public TextView tvfora;
            public ImageView ivfora;
            public ImageView ivforamais;
            public ImageView ivforamenos;
            public TextView tvresultadofora;

            public TextView tvestatistica;
        }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            string ehtmp = "a01";
            // Read before the try so the event id is available to the error toast.
            var b = this[position];
            long evi = b.EI;
            try
            {
                ehtmp = "a02";
                BolaoEventoViewHolder viewHolder = null;

                // New rows are inflated through EmitirBolaoAct.Currentx and get views and click
                // handlers once; recycled rows reuse the holder kept in Tag.
                if (cview == null)
                {
                    ehtmp = "a03";
                    cview = EmitirBolaoAct.Currentx.LayoutInflater.Inflate(Resource.Layout.bolaoevento, null);
                    viewHolder = new BolaoEventoViewHolder();

                    ehtmp = "a03a";
                    viewHolder.llheader = cview.FindViewById<LinearLayout>(Resource.Id.llheader);
                    viewHolder.tvheader = cview.FindViewById<TextView>(Resource.Id.tvheader);
                    viewHolder.tvdata = cview.FindViewById<TextView>(Resource.Id.tvdata);
                    viewHolder.tvhora = cview.FindViewById<TextView>(Resource.Id.tvhora);
                    viewHolder.tvfator = cview.FindViewById<TextView>(Resource.Id.tvfator);
                    viewHolder.tvcasa = cview.FindViewById<TextView>(Resource.Id.tvcasa);
                    viewHolder.ivcasa = cview.FindViewById<ImageView>(Resource.Id.ivcasa);
                    viewHolder.ivcasamais = cview.FindViewById<ImageView>(Resource.Id.ivcasamais);
                    viewHolder.ivcasamenos = cview.FindViewById<ImageView>(Resource.Id.ivcasamenos);
                    viewHolder.tvresultadocasa = cview.FindViewById<TextView>(Resource.Id.tvresultadocasa);
                    viewHolder.tvfora = cview.FindViewById<TextView>(Resource.Id.tvfora);
                    viewHolder.ivfora = cview.FindViewById<ImageView>(Resource.Id.ivfora);
                    viewHolder.ivforamais = cview.FindViewById<ImageView>(Resource.Id.ivforamais);
                    viewHolder.ivforamenos = cview.FindViewById<ImageView>(Resource.Id.ivforamenos);
                    viewHolder.tvresultadofora = cview.FindViewById<TextView>(Resource.Id.tvresultadofora);
                    viewHolder.tvestatistica = cview.FindViewById<TextView>(Resource.Id.tvestatistica);

                    // Participant icons start hidden with no bitmap, so a fresh row shows no stale
                    // image.
                    viewHolder.ivcasa.Visibility = ParticipanteIconeVisibility;
                    viewHolder.ivfora.Visibility = ParticipanteIconeVisibility;

                    viewHolder.ivcasa.SetImageBitmap(null);
                    viewHolder.ivfora.SetImageBitmap(null);

                    // Handlers read the event id from the clicked button's Tag at click time, so a
                    // recycled row acts on the event it was last bound to; a bad tag or failing
                    // update is only toasted.
                    viewHolder.ivcasamais.Click += (s, e) => { try { CliquePlacar((((ImageView)s).Tag).ToString().ToInt64(), true, true); } catch (Exception ex) { GToast.Show(ex.Message, true); } };
                    viewHolder.ivcasamenos.Click += (s, e) => { try { CliquePlacar((((ImageView)s).Tag).ToString().ToInt64(), false, true); } catch (Exception ex) { GToast.Show(ex.Message, true); } };
                    viewHolder.ivforamais.Click += (s, e) => { try { CliquePlacar((((ImageView)s).Tag).ToString().ToInt64(), true, false); } catch (Exception ex) { GToast.Show(ex.Message, true); } };
                    viewHolder.ivforamenos.Click += (s, e) => { try { CliquePlacar((((ImageView)s).Tag).ToString().ToInt64(), false, false); } catch (Exception ex) { GToast.Show(ex.Message, true); } };
                }
                else
                {
                    ehtmp = "a05";
                    viewHolder = (BolaoEventoViewHolder)cview.Tag;

                }

                cview.Tag = viewHolder;
                ehtmp = "d01";

                viewHolder.llheader.Visibility = Utils.ViewStateTrueVisibleFalseGone(position == 0);
                ehtmp = "d02";
                viewHolder.tvdata.Text = b.Ini.ToString("dd/MM");
                viewHolder.tvhora.Text = b.Ini.ToString("HH:mm");
                // A factor of 1 leaves the label empty; any other value shows "Fator:" plus the
                // number.
                if (b.Ft == 1) viewHolder.tvfator.Text = ""; else viewHolder.tvfator.Text = "Fator:" + b.Ft.ToString();
                viewHolder.tvfator.Visibility = FatorVisibility;
                ehtmp = "d04";
                // Utils.GetCasaFora splits b.No into the home name at index 0 and the away name at
                // index 1.
                var ss = Utils.GetCasaFora(b.No);
                viewHolder.tvcasa.Text = ss[0].Capitalize();
                viewHolder.tvfora.Text = ss[1].Capitalize();

                viewHolder.tvresultadocasa.Text = b.Aposta.PlacarCasa.ToString();
                viewHolder.tvresultadofora.Text = b.Aposta.PlacarFora.ToString();

                if (ParticipanteIconeVisibility == ViewStates.Visible)
                {
                    // Icons are set only when exactly two icon names exist, home first.
                    if (b.Ics.Count == 2)
                    {
                        SetIcone(b.Ics[0], viewHolder.ivcasa);
                        SetIcone(b.Ics[1], viewHolder.ivfora);
                    }
                }

                // Minus buttons are hidden at zero so a score cannot go below 0; CliquePlacar
                // checks the same bound.
                viewHolder.ivcasamenos.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(b.Aposta.PlacarCasa > 0);
                viewHolder.ivforamenos.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(b.Aposta.PlacarFora > 0);

                // Every bind rewrites the tags with the current event id, which the click handlers
                // depend on.
                viewHolder.ivcasamais.Tag = b.EI.ToString();
                viewHolder.ivforamais.Tag = b.EI.ToString();
                viewHolder.ivcasamenos.Tag = b.EI.ToString();
                viewHolder.ivforamenos.Tag = b.EI.ToString();

                viewHolder.tvestatistica.Tag = b.EI.ToString();
                // The winner's score box is green and the other light green; a draw makes both
                // blue. Any other value leaves the recycled backgrounds unchanged.
                switch (b.Aposta.Vencedor)
                {
                    case EmitirBolaoEvento.ENVencedor.Casa: viewHolder.tvresultadocasa.SetBackgroundResource(Resource.Drawable.rbgbtngreen); viewHolder.tvresultadofora.SetBackgroundResource(Resource.Drawable.rbgbtngreenclaro); break;
                    case EmitirBolaoEvento.ENVencedor.Empate: viewHolder.tvresultadocasa.SetBackgroundResource(Resource.Drawable.rbgbtnazul); viewHolder.tvresultadofora.SetBackgroundResource(Resource.Drawable.rbgbtnazul); break;
                    case EmitirBolaoEvento.ENVencedor.Fora: viewHolder.tvresultadocasa.SetBackgroundResource(Resource.Drawable.rbgbtngreenclaro); viewHolder.tvresultadofora.SetBackgroundResource(Resource.Drawable.rbgbtngreen); break;
                }

                if (Editando)
                {
                    viewHolder.tvheader.Visibility = ViewStates.Visible;
                }
                else
                {
                    // Read-only mode hides all four buttons and the statistics label and removes
                    // the header text; this runs after the minus-button rule, so it wins.
                    viewHolder.ivcasamais.Visibility = ViewStates.Invisible;
                    viewHolder.ivcasamenos.Visibility = ViewStates.Invisible;
                    viewHolder.ivforamais.Visibility = ViewStates.Invisible;
                    viewHolder.ivforamenos.Visibility = ViewStates.Invisible;
                    viewHolder.tvestatistica.Visibility = ViewStates.Invisible;
                    viewHolder.tvheader.Visibility = ViewStates.Gone;
                }

                ehtmp = "a99";
            }
            catch (Exception ex)
            {
                // A failure leaves the row partly bound and is only toasted with the step marker
                // and event id; the view is still returned.
                GToast.Show("Erro Load " + ex.Message + " " + ehtmp + " Ev:" + evi.ToString(), true);
            }
            return cview;
        }

        /// <summary>
        /// An empty icon name falls back to "nao.png"; the URL combines ApiResourceUrl, the file
        /// name, the app token and width 20. Icon "abc" gives file "abc.png" and cache name
        /// "cache_20x20abc.png", which is also stored in the view's Tag.
        /// </summary>
        private void SetIcone(string ico, ImageView iv)
        {
            string fn = ico == "" ? "nao.png" : ico + ".png";
            string url = Contexto.Ctx.AuthResp.ApiResourceUrl + "/api/v1/resources/p/" + fn + "?apptoken=" + Contexto.AppToken + "&width=20";
            string cfn = "cache_20x20" + fn;
            iv.Tag = cfn;
            Utils.DownloadImagex(url, cfn, iv, true);
        }

        /// <summary>
        /// Returns null when the view's Tag is not a holder.
        /// </summary>
        BolaoEventoViewHolder GetViewHolder(View v)
        {
            return v.Tag as BolaoEventoViewHolder;
        }

        /// <summary>
        /// Sets every item to the same score without refreshing per item, then refreshes once.
        /// </summary>
        public void SetPlacarTodos(int casa, int fora)
        {
            foreach (var i in Itens)
            {
                SetPlacar(i, casa, fora, false);
            }
            UpdateUi();
        }
        /// <summary>
        /// Changes one side of one event by one goal. An unknown event id is ignored, and a result
        /// below zero is dropped: home score 0 with minus gives -1, so nothing changes.
        /// </summary>
        public void CliquePlacar(Int64 evtid, bool add, bool casa)
        {
            var b = Itens.FirstOrDefault(x => x.EI == evtid);
            if (b != null)
            {
                if (casa)
                {
                    int c = b.Aposta.PlacarCasa + (add ? 1 : -1);
                    if (c >= 0)
                        SetPlacar(b, c, b.Aposta.PlacarFora, true);
                }
                else
                {
                    int c = b.Aposta.PlacarFora + (add ? 1 : -1);
                    if (c >= 0)
                        SetPlacar(b, b.Aposta.PlacarCasa, c, true);
                }
            }
        }

        /// <summary>
        /// Writes both scores into the item's Aposta; pass updateui false to batch several changes
        /// before one UpdateUi.
        /// </summary>
        public void SetPlacar(BolaoEventoWorkForceAux bol, int casa, int fora, bool updateui = true)
        {
            bol.Aposta.PlacarCasa = casa;
            bol.Aposta.PlacarFora = fora;
            if (updateui)
            {
                UpdateUi();
            }
        }

        /// <summary>
        /// A frame is shown when at least one item differs from its score and hidden when every
        /// item already has it, or when the list is empty. With all items at 1x0, only fl1x0 is
        /// hidden.
        /// </summary>
        public void UpdateUi()
        {
            var c00 = ViewStates.Invisible;
            var c01 = ViewStates.Invisible;
            var c10 = ViewStates.Invisible;
            var c11 = ViewStates.Invisible;

            foreach (BolaoEventoWorkForceAux b in Itens)
            {
                if ((b.Aposta.PlacarCasa != 0) || (b.Aposta.PlacarFora != 0)) c00 = ViewStates.Visible;
                if ((b.Aposta.PlacarCasa != 1) || (b.Aposta.PlacarFora != 0)) c01 = ViewStates.Visible;
                if ((b.Aposta.PlacarCasa != 0) || (b.Aposta.PlacarFora != 1)) c10 = ViewStates.Visible;
                if ((b.Aposta.PlacarCasa != 1) || (b.Aposta.PlacarFora != 1)) c11 = ViewStates.Visible;
            }
            fl0x0.Visibility = c00;
            fl1x0.Visibility = c01;
            fl0x1.Visibility = c10;
            fl1x1.Visibility = c11;

            // Redraws the rows so changed scores and minus-button states appear.
            this.NotifyDataSetChanged();
        }
    }
}
