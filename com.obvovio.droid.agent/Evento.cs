/*
 * Builds and refreshes a dialog that lists every market of one event with its odds, and supplies
 * helpers for event validity, provider ids and odd lookup. ShowMais opens the dialog, then either
 * reuses a full event cached in EventosFull for under five minutes or fetches it on a pool thread,
 * and afterwards calls AddViews and RefreshMais on the UI thread. AddViews turns the event into a
 * tree of ViewMais nodes (market, optional range header, row of odds, odd) held in three static
 * lists. RefreshMais zeroes each node's visible-child counter, lets every ViewMaisOdd repaint and
 * count itself upward, then hides any container left at zero. The class keeps its state in static
 * fields.
 */
using BelroVan.Pcl.Dto;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using static BelroVan.Pcl.Dto.EventoOdd;
using static BelroVan.Pcl.Dto.Mercado;
using static BelroVan.Pcl.Dto.Utils;
using static com.obvovio.droid.agent.GDialog;

namespace com.obvovio.droid.agent
{
    public class Evento
    {
        /// <summary>
        /// Single dialog instance; the close icon, the fetch error path and odd clicks all dismiss
        /// whichever dialog was opened last.
        /// </summary>
        static GDialog GdMais;
        static Android.Views.View ViewRoot;
        /// <summary>
        /// Id of the event shown in the dialog, or 0 when none is open; the dismiss handler resets
        /// it, which makes AddViews and RefreshMais return early.
        /// </summary>
        public static long EventoIdMais = 0;
        /// <summary>
        /// Market nodes in build order; each owns its range headers through Fs and its odds through
        /// Cs.
        /// </summary>
        static List<ViewMais> ViewMaisMercados = new List<ViewMais>();
        /// <summary>
        /// Horizontal row nodes, one per row of up to two or three odds.
        /// </summary>
        static List<ViewMais> ViewMaisLinhaOdds = new List<ViewMais>();
        /// <summary>
        /// Every odd node of the dialog, repainted one by one by RefreshMais.
        /// </summary>
        static List<ViewMaisOdd> ViewMaisOdds = new List<ViewMaisOdd>();
        /// <summary>
        /// Full events keyed by event id; ShowMais reuses an entry only if its Cob matches the
        /// requested coverage.
        /// </summary>
        static Dictionary<long, EventoFullWorforce> EventosFull = new Dictionary<long, EventoFullWorforce>();
        /// <summary>
        /// Time each EventosFull entry was stored, checked against the five-minute reuse window.
        /// </summary>
        static Dictionary<long, DateTime> EventosFullTstamp = new Dictionary<long, DateTime>();
        static GDialog lastgdest = null;

        /// <summary>
        /// Node of the dialog's view tree; QtFilhoVisivel counts the visible odds below it and
        /// decides whether V is shown.
        /// </summary>
        public class ViewMais
        {
            public Android.Views.View V;
            public int QtFilhoVisivel;
            public List<ViewMaisOdd> Cs = new List<ViewMaisOdd>();
            public List<ViewMais> Fs = new List<ViewMais>();
            /// <summary>
            /// Parent links are set only on odd nodes and range headers; PaiHeaderOdd stays null
            /// for odds placed directly under a market.
            /// </summary>
            public ViewMais PaiMercado;
            public ViewMais PaiHeaderOdd;
            public ViewMais PaiLinhaOdd;
        }
        /// <summary>
        /// Leaf node binding one odd's data to its inflated view and to the text views that show
        /// its Nm and Co.
        /// </summary>
        public class ViewMaisOdd : ViewMais
        {
            public EventoFullWorforce Evtf;
            public EventoFullOddWorforce Odd;
            public Android.Widget.TextView TvTitulo;
            public Android.Widget.TextView TvCotacao;
            public Android.Widget.LinearLayout Ll;
            /// <summary>
            /// Stays VisivelInativa until the first Refresh computes the real state.
            /// </summary>
            private ENEstadoOdd Estado = ENEstadoOdd.VisivelInativa;
            bool Participa;
            bool Evtvalido = true;
            /// <summary>
            /// Recomputes the state through GetEstadoOdd and whether the odd is part of the current
            /// Aposta, then repaints. Callers must zero the parents' counters first, because
            /// painting adds one to each parent whenever the odd is visible.
            /// </summary>
            public void Refresh(bool evtvalido)
            {
                Evtvalido = evtvalido;
                Estado = GetEstadoOdd(Odd, evtvalido);
                Participa = EmitirRalroZaAct.Currentx.Aposta.OddParticipa(Evtf.EI, Odd.MI, Odd.Od, Odd.Fa);
                RefreshBackGround();
            }
            /// <summary>
            /// A selected odd that is no longer VisivelAtiva is dropped through RetirarOdd with the
            /// event id and painted again as unselected by the recursive call. A selected odd is
            /// drawn in the selected colours and returns without incrementing any parent counter;
            /// otherwise the switch paints by state, and both visible states add one to the market,
            /// range header and row counters.
            /// </summary>
            private void RefreshBackGround()
            {
                if (Participa && Estado != ENEstadoOdd.VisivelAtiva)
                {
                    EmitirRalroZaAct.Currentx.Aposta.RetirarOdd(Evtf.EI);
                    Participa = false;
                    RefreshBackGround();
                    return;
                }
                if (Participa)
                {
                    Ll.Visibility = Android.Views.ViewStates.Visible;
                    Ll.SetBackgroundResource(Resource.Drawable.oddmangrey);
                    TvTitulo.SetTextColor(GTextViewOdd.CorOddSelecionada);
                    TvCotacao.SetTextColor(GTextViewOdd.CorOddSelecionada);
                    TvCotacao.SetBackgroundDrawable(null);
                    TvTitulo.Text = Odd.Nm;
                    TvCotacao.Text = Odd.Co.ToString("#,##0.00");
                    return;
                }
                switch (Estado)
                {
                    // Invisible keeps the odd's space in its row, unlike Gone.
                    case ENEstadoOdd.Invisivel:
                        Ll.Visibility = Android.Views.ViewStates.Invisible;
                        break;
                    case ENEstadoOdd.VisivelAtiva:
                        Ll.Visibility = Android.Views.ViewStates.Visible;
                        Ll.SetBackgroundResource(Resource.Drawable.oddmangreywhite);
                        TvTitulo.SetTextColor(GTextViewOdd.CorOddNaoSelecionada);
                        TvTitulo.Text = Odd.Nm;
                        TvCotacao.SetTextColor(GTextViewOdd.CorOddNaoSelecionada);
                        TvCotacao.SetBackgroundDrawable(null);
                        TvCotacao.Text = Odd.Co.ToString("#,##0.00");
                        // Visible odds propagate upward so RefreshMais can hide markets, headers
                        // and rows that end up empty.
                        PaiMercado.QtFilhoVisivel++;
                        if (PaiHeaderOdd != null)
                            PaiHeaderOdd.QtFilhoVisivel++;
                        PaiLinhaOdd.QtFilhoVisivel++;
                        // Only an active odd can get the rise or fall highlight.
                        ResolvePiscar();
                        break;
                    case ENEstadoOdd.VisivelInativa:
                        Ll.Visibility = Android.Views.ViewStates.Visible;
                        Ll.SetBackgroundResource(Resource.Drawable.oddmangreywhite);
                        TvTitulo.SetTextColor(GTextViewOdd.CorOddNaoSelecionada);
                        TvTitulo.Text = Odd.Nm;
                        TvCotacao.SetTextColor(GTextViewOdd.CorOddNaoSelecionada);
                        // An inactive odd shows stripes in place of a value.
                        TvCotacao.SetBackgroundResource(Resource.Drawable.stripesprogressbar);
                        TvCotacao.Text = "";
                        PaiMercado.QtFilhoVisivel++;
                        if (PaiHeaderOdd != null)
                            PaiHeaderOdd.QtFilhoVisivel++;
                        PaiLinhaOdd.QtFilhoVisivel++;
                        break;
                }
            }
            /// <summary>
            /// Flashes the Co text after a recent change: it returns when CoAlt is more than 50
            /// seconds old or Di is Indefinido, otherwise colours the text by direction and runs a
            /// 200 ms alpha animation from 0.1 to 1 that reverses and repeats ten times.
            /// </summary>
            private void ResolvePiscar()
            {
                try
                {
                    if (DateTime.Now.Subtract(Odd.CoAlt).TotalSeconds > 50 || Odd.Di == EventoOddRootWorkForce.ENDirecao.Indefinido)
                        return;
                    switch (Odd.Di)
                    {
                        case EventoOddRootWorkForce.ENDirecao.Aumento:
                            TvCotacao.SetBackgroundResource(Resource.Drawable.subiu);
                            TvCotacao.SetTextColor(GTextViewOdd.CorOddUp);
                            break;
                        case EventoOddRootWorkForce.ENDirecao.Reducao:
                            TvCotacao.SetBackgroundResource(Resource.Drawable.desceu);
                            TvCotacao.SetTextColor(GTextViewOdd.CorOddDown);
                            break;
                    }
                    Android.Views.Animations.Animation an = new Android.Views.Animations.AlphaAnimation(0.1f, 1);
                    an.Duration = 200;
                    an.StartOffset = 10;
                    an.RepeatMode = Android.Views.Animations.RepeatMode.Reverse;
                    an.RepeatCount = 10;
                    an.AnimationEnd += (s, e) =>
                    {
                        try
                        {
                            // Clearing Di makes the next repaint take the early return in
                            // ResolvePiscar, so the odd settles into its plain active look instead
                            // of flashing again.
                            Odd.Di = EventoOddRootWorkForce.ENDirecao.Indefinido;
                            RefreshBackGround();
                        }
                        catch (Exception exr)
                        {
                            GToast.Show("erro blink " + exr.Message);
                        }
                    };
                    TvCotacao.StartAnimation(an);
                }
                catch (Exception ex)
                {
                    GToast.Show("erro blink " + ex.Message);
                }
            }
        }
        /// <summary>
        /// Empties all tracking lists and the cache, so the next ShowMais for any event goes to the
        /// server.
        /// </summary>
        public static void ClearEventos()
        {
            EventoIdMais = 0;
            ViewMaisMercados.Clear();
            ViewMaisLinhaOdds.Clear();
            ViewMaisOdds.Clear();
            EventosFull.Clear();
            EventosFullTstamp.Clear();
        }

        /// <summary>
        /// Opens the dialog for an event found in Contexto.Ctx.Eventos and returns silently if the
        /// id is unknown; exceptions raised before the background work starts end in a message box.
        /// </summary>
        public static void ShowMais(long id, ENCobertura cob)
        {
            try
            {
                var cx = Contexto.TopActivity;
                var evt = Contexto.Ctx.Eventos.FirstOrDefault(x => x.EI == id);
                if (evt == null)
                    return;
                EventoIdMais = evt.EI;
                ViewRoot = cx.LayoutInflater.Inflate(Resource.Layout.evento_mais, null);
                var llroot = ViewRoot.FindViewById<Android.Widget.LinearLayout>(Resource.Id.llroot);
                // The first two elements that GetCasaFora returns for No fill tvcasa and tvfora.
                ViewRoot.FindViewById<Android.Widget.TextView>(Resource.Id.tvcasa).Text = Utils.GetCasaFora(evt.No)[0].Capitalize();
                ViewRoot.FindViewById<Android.Widget.TextView>(Resource.Id.tvfora).Text = Utils.GetCasaFora(evt.No)[1].Capitalize();
                ViewRoot.FindViewById<Android.Widget.TextView>(Resource.Id.tvdata).Text = evt.Ini.ToString("dd/MM");
                ViewRoot.FindViewById<Android.Widget.TextView>(Resource.Id.tvhora).Text = evt.Ini.ToString("HH:mm");
                ViewRoot.FindViewById<Android.Widget.ImageView>(Resource.Id.ivfechar).Click += (s, e) =>
                {
                    GdMais.Dismiss();
                };
                GdMais = new GDialog(cx);
                // Resetting the id on dismiss stops later refreshes from touching this dialog's
                // views.
                GdMais.DismissEvent += (s, e) => { EventoIdMais = 0; };
                GdMais.SetContentView(ViewRoot);
                GdMais.SetCanceledOnTouchOutside(true);
                GdMais.Show(Android.Views.GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90), Utils.PxHeightTela(70));
                // Cache hit needs the same coverage and a store time under five minutes ago, e.g.
                // fetched 3 minutes ago with the same Cob; the tree is rebuilt and
                // RefreshMais(true) merges the latest values from the event list into the cached
                // odds. A missing timestamp or an older entry falls through to a fetch.
                if (EventosFull.ContainsKey(id) && EventosFull[id].Cob == cob)
                {
                    if (EventosFullTstamp.ContainsKey(id))
                        if (DateTime.Now.Subtract(EventosFullTstamp[id]).TotalMinutes < 5)
                        {
                            AddViews(llroot);
                            RefreshMais(true);
                            return;
                        }
                }
                // Both panels stay hidden while loading; RefreshMais later decides which one to
                // show.
                ViewRoot.FindViewById<Android.Widget.TextView>(Resource.Id.tvnoodds).Visibility = Android.Views.ViewStates.Gone;
                ViewRoot.FindViewById<Android.Widget.ScrollView>(Resource.Id.scrollmais).Visibility = Android.Views.ViewStates.Gone;
                Contexto.TopActivity.ShowProgressDialog("Carregando Odds", true);
                // The request runs off the UI thread; views are touched again only inside
                // RunOnUiThread.
                ThreadPool.QueueUserWorkItem(async (x) =>
                {
                    try
                    {
                        EventoFullWorkForceReq req = new EventoFullWorkForceReq();
                        req.Cobertura = cob;
                        req.EventoId = id;
                        req.ApenasValidas = false;
                        var resp = await Contexto.Ctx.RestClient.Post<EventoFullWorkForceReq, EventoFullWorforce>("api/v1/root/Evento/workforce/full", req, true);
                        // Before caching, every Co, in range groups and directly under markets, is
                        // replaced by what GetTaxaCotacaoEventoAjustada returns for the event's
                        // MI, the odd's Co and the odd's MI.
                        foreach (var m in resp.Ms)
                        {
                            if (m.Fs != null && m.Fs.Count > 0)
                                foreach (var f in m.Fs)
                                    foreach (var o in f.Cs)
                                        o.Co = Contexto.Ctx.GetTaxaCotacaoEventoAjustada(resp.MI, o.Co, o.MI);
                            if (m.Cs != null && m.Cs.Count > 0)
                                foreach (var o in m.Cs)
                                    o.Co = Contexto.Ctx.GetTaxaCotacaoEventoAjustada(resp.MI, o.Co, o.MI);
                        }
                        // Store or overwrite the response and its time so another ShowMais within
                        // five minutes can reuse it.
                        if (EventosFull.ContainsKey(id))
                            EventosFull[id] = resp;
                        else
                            EventosFull.Add(id, resp);
                        if (EventosFullTstamp.ContainsKey(id))
                            EventosFullTstamp[id] = DateTime.Now;
                        else
                            EventosFullTstamp.Add(id, DateTime.Now);
                        Contexto.MainActivity.RunOnUiThread(() =>
                        {
                            AddViews(llroot);
                            // Fresh data is passed with false, so the fetched values are shown as
                            // they are, without merging from the event list.
                            RefreshMais(false);
                            Contexto.TopActivity.HideProgressDialog();
                        });
                    }
                    catch (Exception ex)
                    {
                        // On any failure the progress dialog is closed and the dialog dismissed,
                        // which also resets EventoIdMais.
                        Contexto.MainActivity.RunOnUiThread(() =>
                        {
                            Contexto.TopActivity.HideProgressDialog();
                            GToast.Show("Erro carregando Odds " + ex.Message, false);
                            GdMais.Dismiss();
                        });
                    }
                });
            }
            catch (Exception ex)
            {
                ShowMessage("Erro Show Mais " + ex.Message, "", "OK");
            }
        }

        /// <summary>
        /// Rebuilds the whole tree for the current event from EventosFull; the three node lists and
        /// the root layout are cleared first so RefreshMais only walks nodes whose views are on
        /// screen.
        /// </summary>
        public static void AddViews(Android.Widget.LinearLayout llroot)
        {
            if (EventoIdMais == 0 || !EventosFull.ContainsKey(EventoIdMais))
                return;
            var evtf = EventosFull[EventoIdMais];
            ViewMaisMercados.Clear();
            ViewMaisLinhaOdds.Clear();
            ViewMaisOdds.Clear();
            llroot.RemoveAllViews();

            foreach (var m in evtf.Ms)
                AddHeaderMercado(evtf, llroot, m);
        }
        /// <summary>
        /// Inflates one market block with its title and registers a node in ViewMaisMercados. Range
        /// groups go inside the block's own layout, while odds listed directly under the market are
        /// added to llpai, the dialog root, after the block.
        /// </summary>
        private static void AddHeaderMercado(EventoFullWorforce evtf, Android.Widget.LinearLayout llpai, EventoFullMercadoWorkforce merc)
        {
            var activity = Contexto.TopActivity;
            var view = activity.LayoutInflater.Inflate(Resource.Layout.evento_mostrar_mercado, null);
            llpai.AddView(view, new Android.Widget.LinearLayout.LayoutParams(Android.Widget.LinearLayout.LayoutParams.MatchParent, Android.Widget.LinearLayout.LayoutParams.WrapContent));
            var llhdm = view.FindViewById<Android.Widget.LinearLayout>(Resource.Id.llroot);
            view.FindViewById<Android.Widget.TextView>(Resource.Id.tvheaderdm).Text = merc.Tit;
            ViewMais hd = new ViewMais();
            hd.V = view;
            ViewMaisMercados.Add(hd);
            if (merc.Fs != null && merc.Fs.Count > 0)
                foreach (var hodd in merc.Fs)
                    AddHeaderOdd(evtf, llhdm, hodd, merc, hd);
            if (merc.Cs != null && merc.Cs.Count > 0)
                AddOdds(evtf, llpai, merc.Cs, null, merc, hd, null);
        }
        /// <summary>
        /// Inflates a range header inside the market's layout, links it to the market node, and
        /// lays its odds out below it in that same layout.
        /// </summary>
        private static void AddHeaderOdd(EventoFullWorforce evtf, Android.Widget.LinearLayout llpai, EventoFullFaixaWorforce hodd, EventoFullMercadoWorkforce merc, ViewMais paimercado)
        {
            var activity = Contexto.TopActivity;
            var view = activity.LayoutInflater.Inflate(Resource.Layout.evento_mostrar_faixa, null);
            llpai.AddView(view, new Android.Widget.LinearLayout.LayoutParams(Android.Widget.LinearLayout.LayoutParams.MatchParent, Android.Widget.LinearLayout.LayoutParams.WrapContent));
            var llhdm = view.FindViewById<Android.Widget.LinearLayout>(Resource.Id.llroot);
            view.FindViewById<Android.Widget.TextView>(Resource.Id.tvheaderdm).Text = hodd.Tit;
            ViewMais hd = new ViewMais();
            hd.V = view;
            hd.PaiMercado = paimercado;
            paimercado.Fs.Add(hd);
            if (hodd.Cs != null && hodd.Cs.Count > 0)
                AddOdds(evtf, llpai, hodd.Cs, hodd, merc, paimercado, hd);
        }
        /// <summary>
        /// Lays odds out in rows: three columns only when there are exactly three odds, otherwise
        /// two, e.g. five odds give rows of 2, 2 and 1 and three odds give one row of 3. A new row
        /// and row node start whenever the current row is full.
        /// </summary>
        private static void AddOdds(EventoFullWorforce evtf, Android.Widget.LinearLayout llpai, List<EventoFullOddWorforce> odds, EventoFullFaixaWorforce faixa, EventoFullMercadoWorkforce merc, ViewMais paimercado, ViewMais paiheaderodds)
        {
            var activity = Contexto.TopActivity;
            int qtcolunas = odds.Count == 3 ? 3 : 2;
            Android.Widget.LinearLayout ll = null;
            ViewMais vll = null;
            foreach (var o in odds)
            {
                if (ll == null || ll.ChildCount == qtcolunas)
                {
                    ll = CriarLL(llpai);
                    vll = new ViewMais();
                    vll.V = ll;
                    ViewMaisLinhaOdds.Add(vll);
                }
                AddOdd(evtf, ll, o, faixa, merc, qtcolunas, paimercado, vll, paiheaderodds);
            }
        }
        /// <summary>
        /// Horizontal row added to llpai at full width and wrapped height, with a small left
        /// padding.
        /// </summary>
        private static Android.Widget.LinearLayout CriarLL(Android.Widget.LinearLayout llpai)
        {
            var activity = Contexto.TopActivity;
            var p = new Android.Views.ViewGroup.LayoutParams(Android.Views.ViewGroup.LayoutParams.MatchParent, Android.Views.ViewGroup.LayoutParams.WrapContent);
            Android.Widget.LinearLayout ll = new Android.Widget.LinearLayout(activity);
            ll.Orientation = Android.Widget.Orientation.Horizontal;
            llpai.AddView(ll,p);
            ll.SetPadding(8, 0, 0, 0);
            return ll;
        }
        /// <summary>
        /// Inflates one odd with weight 1 so the odds share the row's width, wires it to its
        /// market, row and optional header nodes, and registers it in the market's Cs and in
        /// ViewMaisOdds.
        /// </summary>
        private static void AddOdd(EventoFullWorforce evtf, Android.Widget.LinearLayout llpai, EventoFullOddWorforce odd, EventoFullFaixaWorforce faixa, EventoFullMercadoWorkforce merc, int qtcols, ViewMais paimercado, ViewMais pailinhaodds, ViewMais paiheaderodds)
        {
            try
            {
                var activity = Contexto.TopActivity;
                var view = activity.LayoutInflater.Inflate(Resource.Layout.evento_mostrar_odd, null);
                var params1 = new Android.Widget.LinearLayout.LayoutParams(Android.Widget.LinearLayout.LayoutParams.MatchParent
                                                                        , Android.Widget.LinearLayout.LayoutParams.WrapContent,1f);
                params1.SetMargins(5,4,5,4);
                llpai.AddView(view, params1);
                ViewMaisOdd VOdd = new ViewMaisOdd();
                VOdd.V = view;
                VOdd.Ll = view.FindViewById<Android.Widget.LinearLayout>(Resource.Id.llroot);
                VOdd.TvTitulo = view.FindViewById<Android.Widget.TextView>(Resource.Id.tvheaderdm);
                VOdd.TvCotacao = view.FindViewById<Android.Widget.TextView>(Resource.Id.tvoddcotacaomais);
                VOdd.Odd = odd;
                VOdd.Evtf = evtf;
                VOdd.PaiMercado = paimercado;
                VOdd.PaiHeaderOdd = paiheaderodds;
                VOdd.PaiLinhaOdd = pailinhaodds;
                paimercado.Cs.Add(VOdd);
                ViewMaisOdds.Add(VOdd);
                // A click acts only when the odd is already in the Aposta or is VisivelAtiva,
                // checked again with the coverage of EventosAdp; the callback given to ClicouOddz
                // closes the dialog and refreshes the events adapter.
                VOdd.Ll.Click += (s, e) =>
                {
                    try
                    {
                        var part = EmitirRalroZaAct.Currentx.Aposta.OddParticipa(evtf.EI, odd.MI, odd.Od, odd.Fa);
                        if (part || GetEstadoOdd(odd, ValidAlive(evtf, EmitirRalroZaAct.Currentx.EventosAdp.Cobertura)) == ENEstadoOdd.VisivelAtiva)
                        {
                            EmitirRalroZaAct.Currentx.Aposta.ClicouOddz(evtf.EI, () =>
                            {
                                GdMais.Dismiss();
                                if (EmitirRalroZaAct.Currentx != null && EmitirRalroZaAct.Currentx.EventosAdp != null)
                                    EmitirRalroZaAct.Currentx.EventosAdp.NotifyDataSetChanged();
                            }, odd.MI, odd.Od, odd.Fa, odd.Co, odd.NmM, odd.Nm, odd.NmG);
                        }
                    }
                    catch (Exception exc)
                    {
                        GToast.Show("Erro click 2 " + exc.Message);
                    }
                };
            }
            catch (Exception ex)
            {
                GToast.Show("Erro click 1 " + ex.Message);
            }
        }
        /// <summary>
        /// Repaints the open dialog: counters are zeroed, each odd node repaints and counts itself
        /// into its parents, then containers with no visible children are set to Gone. With
        /// fromcache true each odd is first updated from the live event in Contexto.Ctx.Eventos. A
        /// missing EventosFull entry throws and ends in the toast.
        /// </summary>
        public static void RefreshMais(bool fromcache = true)
        {
            try
            {
                if (EventoIdMais == 0)
                    return;
                var evtf = EventosFull[EventoIdMais];
                var evtfull = Contexto.Ctx.Eventos.FirstOrDefault(x => x.EI == evtf.EI);
                if (evtfull == null)
                    return;
                ViewRoot.FindViewById<Android.Widget.TextView>(Resource.Id.tvnoodds).Visibility = Android.Views.ViewStates.Gone;
                bool valido = ValidAlive(evtfull, evtf.Cob);
                foreach (var m in ViewMaisMercados)
                {
                    m.QtFilhoVisivel = 0;
                    foreach (var ho in m.Fs)
                        ho.QtFilhoVisivel = 0;
                }
                foreach (var l in ViewMaisLinhaOdds)
                    l.QtFilhoVisivel = 0;
                foreach (var vo in ViewMaisOdds)
                {
                    if (fromcache)
                    {
                        EventoOddRootWorkForce fod = null;
                        // Live odds are matched by ChaveInterna in OsPM or OsAV according to the
                        // cached coverage.
                        if (evtf.Cob == ENCobertura.PM)
                            fod = evtfull.OsPM.FirstOrDefault(x => x.ChaveInterna == vo.Odd.ChaveInterna);
                        else
                            fod = evtfull.OsAV.FirstOrDefault(x => x.ChaveInterna == vo.Odd.ChaveInterna);
                        if (fod != null)
                        {
                            // Direction goes from the old to the new value, e.g. 2.10 to 1.95
                            // gives Reducao and 1.95 to 2.10 gives Aumento; equal values keep the
                            // previous Di. CoAlt is stamped on every match, so a set direction
                            // keeps flashing for up to 50 seconds.
                            if (vo.Odd.Co != fod.Co)
                                vo.Odd.Di = vo.Odd.Co > fod.Co ? EventoOddRootWorkForce.ENDirecao.Reducao : EventoOddRootWorkForce.ENDirecao.Aumento;
                            vo.Odd.CoAnt = vo.Odd.Co;
                            vo.Odd.Co = fod.Co;
                            vo.Odd.StsM = fod.StsM;
                            vo.Odd.A = fod.A;
                            vo.Odd.St = fod.St;
                            vo.Odd.CoAlt = DateTime.Now;
                        }
                    }
                    vo.Refresh(valido);
                }
                // Every market node is counted, visible or not, so tvnoodds shows only when the
                // event has no markets at all.
                int qtpsvalida = 0;
                foreach (var m in ViewMaisMercados)
                {
                    m.V.Visibility = m.QtFilhoVisivel > 0 ? Android.Views.ViewStates.Visible : Android.Views.ViewStates.Gone;
                    qtpsvalida++;
                    foreach (var ho in m.Fs)
                        ho.V.Visibility = ho.QtFilhoVisivel == 0 ? Android.Views.ViewStates.Gone : Android.Views.ViewStates.Visible;
                }
                foreach (var l in ViewMaisLinhaOdds)
                    l.V.Visibility = l.QtFilhoVisivel == 0 ? Android.Views.ViewStates.Gone : Android.Views.ViewStates.Visible;
                ViewRoot.FindViewById<Android.Widget.TextView>(Resource.Id.tvnoodds).Visibility = Utils.ViewStateTrueVisibleFalseGone(qtpsvalida == 0);
                ViewRoot.FindViewById<Android.Widget.ScrollView>(Resource.Id.scrollmais).Visibility = Utils.ViewStateTrueVisibleFalseGone(qtpsvalida > 0);
            }
            catch (Exception ex)
            {
                GToast.Show("Erro refresh odds Mais " + ex.Message);
            }
        }
        /// <summary>
        /// Returns the event's IdProvedor2 as text, stored in ConfigApp under a key per event id;
        /// an empty stored value counts as not stored, so the REST call runs and its result is
        /// saved for later calls.
        /// </summary>
        public static async Task<string> GetEventoIdProvedor(long evtid)
        {
            string idprovedor = Contexto.Ctx.ConfigApp.Load("evtidprov_" + evtid.ToString(), "", true);
            if (idprovedor == "")
            {
                EventoProvedor ep = await Contexto.Ctx.RestClient.Get<EventoProvedor>("api/v1/root/evento/" + evtid + "/provedor", true);
                idprovedor = ep.IdProvedor2.ToString();
                Contexto.Ctx.ConfigApp.Save("evtidprov_" + evtid.ToString(), idprovedor, true);
            }
            return idprovedor;
        }
        /// <summary>
        /// Places the group's odds into a list sized to the largest SequenciaColuna, one slot per
        /// column. Each group entry writes matching odds of its coverage to slot SequenciaColuna -
        /// 1, the last match winning; slots with no match stay null. E.g. entries for columns 1 and
        /// 3 with a match only for column 1 give [odd, null, null].
        /// </summary>
        public static List<EventoOddRootWorkForce> GetOdds(EventoWorkForce evt, List<GrupoOdd> oddsdogrupo)
        {
            List<EventoOddRootWorkForce> odds = new List<EventoOddRootWorkForce>();
            for (int i = 0; i < oddsdogrupo.Max(x => x.SequenciaColuna); i++)
                odds.Add(null);
            foreach (var odddogrupo in oddsdogrupo)
                foreach (var od in (odddogrupo.Cobertura == ENCobertura.PM ? evt.OsPM : evt.OsAV).Where(x => x.MI == odddogrupo.MercadoId && x.Od == odddogrupo.Odd && x.Fa == odddogrupo.Faixa))
                    odds[odddogrupo.SequenciaColuna - 1] = od;
            return odds;
        }
        /// <summary>
        /// Tells whether the event's odds can be used for the given coverage, based on the times
        /// stored in Contexto.Ctx.Alive.
        /// </summary>
        public static bool ValidAlive(EventoBaseWorkForce evt, BelroVan.Pcl.Dto.Mercado.ENCobertura cobertura)
        {
            // PM: false once IniL has passed; true while it is five minutes or more away; in the
            // last five minutes, true only if key 3 in Alive is younger than ValidadeAlivePM
            // seconds. E.g. start in 3 minutes and key 3 stored 10 seconds ago with a limit of 30
            // gives true.
            if (cobertura == BelroVan.Pcl.Dto.Mercado.ENCobertura.PM)
                return (evt.IniL > DateTime.Now ? (evt.IniL.Subtract(DateTime.Now).TotalMinutes < 5 ? (Contexto.Ctx.Alive.ContainsKey("3") ? (DateTime.Now.Subtract(Contexto.Ctx.Alive["3"]).TotalSeconds < Contexto.Ctx.AuthResp.ConfigsComum.ValidadeAlivePM) : false) : true) : false);
            else
            {
                // With no key 1 the age defaults to 999 seconds, which fails any ValidadeAliveAV
                // below 999; e.g. key 1 stored 20 seconds ago with a limit of 30 gives true.
                double segundos = 999;
                if (Contexto.Ctx.Alive.ContainsKey("1"))
                    segundos = DateTime.Now.Subtract(Contexto.Ctx.Alive["1"]).TotalSeconds;
                return segundos <= Contexto.Ctx.AuthResp.ConfigsComum.ValidadeAliveAV;
            }
        }
    }
}
