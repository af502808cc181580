/*
 * Builds the list of event filter buttons shown by EmitirRalroZaAct and renders each one as an
 * icon plus a title. CarregarFiltros creates the items once, in the constructor. Each item gets a
 * click action that changes the filter on EmitirRalroZaAct.Currentx.EventosAdp and then calls
 * NotifyDataSetChanged. That makes GetView redraw every button, choosing its on or off icon by
 * comparing the item with that adapter's current TagFiltro, Cobertura or ModalidadeId. The search
 * item opens a dialog through PesquisarEvento, whose OK and Cancel buttons set the text filter on
 * the same events adapter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Mercado;
using Android.Text;
using Android.Views.InputMethods;

namespace com.obvovio.droid.agent
{
    public class EmitirRalroZaFiltrosAdp : BaseAdapter<EmitirRalroZaFiltrosItem>
    {
        EmitirRalroZaAct Act = null;
        /// <summary>
        /// Replaced in the constructor by CarregarFiltros; indexes here are the adapter positions
        /// used by GetView and the indexer.
        /// </summary>
        public List<EmitirRalroZaFiltrosItem> Itens = new List<EmitirRalroZaFiltrosItem>();

        public EmitirRalroZaFiltrosAdp(EmitirRalroZaAct act)
        {
            Act = act;
            Itens = CarregarFiltros();
        }

        public override int Count
        {
            get
            {
                return Itens.Count;
            }
        }

        public override EmitirRalroZaFiltrosItem this[int position]
        {
            get
            {
                return Itens[position];
            }
        }

        public override long GetItemId(int position)
        {
            // The position doubles as the id, so ids stay meaningful only while Itens is not
            // rebuilt.
            return position;
        }

        private ViewHolder GetViewHolder(View v)
        {
            return v.Tag as ViewHolder;
        }

        private class ViewHolder : Java.Lang.Object
        {
            public EmitirRalroZaFiltrosItem disp;
            public LinearLayout llroot;
            public ImageView iv;
            public TextView tv;
        }

        /// <summary>
        /// idx counts only Modalidade items, in the order of Contexto.Ctx.ModalidadesEvento, so idx
        /// 0 is the first modality whether or not the AO VIVO item exists; an idx outside that
        /// range throws ArgumentOutOfRangeException.
        /// </summary>
        public void SetModalidade(int idx)
        {
            Itens.Where(x => x.Tipo == EmitirRalroZaFiltrosItem.ENTipo.Modalidade).ToList()[idx].Executar();
        }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            EmitirRalroZaFiltrosItem item = Itens[position];

            // A null cview means a new row must be inflated; otherwise the recycled row's holder
            // is reused and rebound to this item.
            bool criar = (cview == null);
            ViewHolder vh = (criar) ? new ViewHolder() : GetViewHolder(cview);
            vh.disp = item;

            if (criar)
            {
                cview = Act.LayoutInflater.Inflate(Resource.Layout.emitirralrozafiltrositem, null);
                vh.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                // The handler reads the holder from cview's Tag at click time instead of capturing
                // item, because a recycled row is rebound to other positions and must run the
                // action of the item it currently shows.
                vh.llroot.Click += delegate
                {
                    GetViewHolder(cview).disp.Executar();
                };
                vh.iv = cview.FindViewById<ImageView>(Resource.Id.iv);
                vh.tv = cview.FindViewById<TextView>(Resource.Id.tv);
            }

            vh.tv.Text = item.Titulo;

            // bsel picks the on or off icon: a Filtro item is on when its Tag equals TagFiltro,
            // AoVivo when coverage is AV, and a Modalidade item when its Tag equals ModalidadeId
            // as text.
            bool bsel = false;
            switch (vh.disp.Tipo)
            {
                case EmitirRalroZaFiltrosItem.ENTipo.Filtro:
                    bsel = (EmitirRalroZaAct.Currentx.EventosAdp.TagFiltro == vh.disp.Tag);
                    break;
                case EmitirRalroZaFiltrosItem.ENTipo.AoVivo:
                    bsel = (EmitirRalroZaAct.Currentx.EventosAdp.Cobertura == ENCobertura.AV);
                    break;
                case EmitirRalroZaFiltrosItem.ENTipo.Modalidade:
                    bsel = (EmitirRalroZaAct.Currentx.EventosAdp.ModalidadeId.ToString() == vh.disp.Tag);
                    break;
            }

            // Items built with file names load the icon from the API resources path, cached under
            // "cache_" plus the file name so on and off icons are cached separately; items built
            // with drawable ids use the local resource only when the id is positive.
            if (vh.disp.IconeRemOff != "")
            {
                string urlicn = ((AuthRespBase)Contexto.Ctx.AuthResp).ApiResourceUrl + "/api/v1/resources/droid/" + ((bsel) ? vh.disp.IconeRemOn : vh.disp.IconeRemOff) + "?apptoken=" + Contexto.AppToken;
                string cacheicn = "cache_" + ((bsel) ? vh.disp.IconeRemOn : vh.disp.IconeRemOff);
                Utils.DownloadImagex(urlicn, cacheicn, vh.iv);
            }
            else
            {
                if (vh.disp.IconeDrawOff > 0)
                {
                    vh.iv.SetImageResource((bsel) ? vh.disp.IconeDrawOn : vh.disp.IconeDrawOff);
                }
            }

            // Set on every call so a newly inflated row carries its holder for later recycling and
            // for the click handler.
            cview.Tag = vh;

            return cview;
        }

        public List<EmitirRalroZaFiltrosItem> CarregarFiltros()
        {
            List<EmitirRalroZaFiltrosItem> lisret = new List<EmitirRalroZaFiltrosItem>();

            lisret.Add(new EmitirRalroZaFiltrosItem("TODOS", EmitirRalroZaFiltrosItem.ENTipo.Filtro, "TO", "icnfiltroevttodosoff.png", "icnfiltroevttodoson.png", () =>
            {
                EmitirRalroZaAct.Currentx.EventosAdp.SetModalidade(1, ENCobertura.PM);
                EmitirRalroZaAct.Currentx.spgruposevento.SetSelection(0);
                NotifyDataSetChanged();
            }));

            lisret.Add(new EmitirRalroZaFiltrosItem("PESQUISA", EmitirRalroZaFiltrosItem.ENTipo.Filtro, "PE", "icnfiltrobuscaoff.png", "icnfiltrobuscaon.png", () =>
            {
                PesquisarEvento();
                NotifyDataSetChanged();
            }));

            if (Contexto.Ctx.HasAgente && Contexto.Ctx.PadraoAgenteLogado.PermitidoAV)
            {
                lisret.Add(new EmitirRalroZaFiltrosItem("AO VIVO", EmitirRalroZaFiltrosItem.ENTipo.AoVivo, "AO", "icnfiltroevtaovivooff.png", "icnfiltroevtaovivoon.png", () =>
                {
                    EmitirRalroZaAct.Currentx.EventosAdp.SetModalidade(1, ENCobertura.AV);
                    NotifyDataSetChanged();
                }));
            }

            lisret.Add(new EmitirRalroZaFiltrosItem("PRX HORA", EmitirRalroZaFiltrosItem.ENTipo.Filtro, "PRXHORA", "icnfiltroevtprxhoraoff.png", "icnfiltroevtprxhoraon.png", () =>
            {
                // Keeps events that start after now and less than 60 minutes away. At 14:00, an
                // event at 14:59 passes, one at 15:00 does not, and one that started at 13:50
                // fails the first test.
                EmitirRalroZaAct.Currentx.EventosAdp.SetFiltro(w => w.IniL>DateTime.Now && w.IniL.Subtract(DateTime.Now).TotalMinutes<60, "PRXHORA", "", true);
                NotifyDataSetChanged();
            }));
            lisret.Add(new EmitirRalroZaFiltrosItem("HOJE", EmitirRalroZaFiltrosItem.ENTipo.Filtro, "HOJE", "icnfiltroevthojeoff.png", "icnfiltroevthojeon.png", () =>
            {
                EmitirRalroZaAct.Currentx.EventosAdp.SetFiltro(w => (w.IniL).Date == DateTime.Now.Date, "HOJE", "", true);
                NotifyDataSetChanged();
            }));
            lisret.Add(new EmitirRalroZaFiltrosItem("AMANHÃ", EmitirRalroZaFiltrosItem.ENTipo.Filtro, "AMANHA", "icnfiltroevtamanhaoff.png", "icnfiltroevtamanhaon.png", () =>
            {
                EmitirRalroZaAct.Currentx.EventosAdp.SetFiltro(w => (w.IniL).Date == DateTime.Now.Date.AddDays(1), "AMANHA", "", true);
                NotifyDataSetChanged();
            }));

            // Each iteration of a C# foreach has its own moda variable, so every button's lambda
            // selects its own MI.
            foreach (ModalidadeEvento moda in Contexto.Ctx.ModalidadesEvento)
            {
                lisret.Add(new EmitirRalroZaFiltrosItem(moda.No, EmitirRalroZaFiltrosItem.ENTipo.Modalidade, moda.MI.ToString(), "icnfiltroevtmoda" + moda.MI.ToString() + "off.png", "icnfiltroevtmoda" + moda.MI.ToString() + "on.png", () =>
                {
                    EmitirRalroZaAct.Currentx.EventosAdp.SetModalidade(moda.MI, ENCobertura.PM);
                    NotifyDataSetChanged();
                }));
            }

            return lisret;
        }

        /// <summary>
        /// Opens a dialog prefilled with the current search text; the events adapter changes only
        /// when OK or Cancel is pressed.
        /// </summary>
        public void PesquisarEvento()
        {
            try
            {
                GDialog gd = new GDialog(Act);
                View viewgdialog = Act.LayoutInflater.Inflate(Resource.Layout.dialogoinformarfiltropesquisa, null);

                EditText etfiltro = viewgdialog.FindViewById<EditText>(Resource.Id.et_text);

                Button btcancel = viewgdialog.FindViewById<Button>(Resource.Id.bt_cancel);
                Button btok = viewgdialog.FindViewById<Button>(Resource.Id.bt_ok);

                etfiltro.Text = EmitirRalroZaAct.Currentx.EventosAdp.FiltroPesquisaEvento;

                // Forces typed text to upper case; the match below lowercases both sides, so case
                // does not change results.
                etfiltro.SetFilters(new Android.Text.IInputFilter[] { new InputFilterAllCaps() });

                // The keyboard's Send action follows the same path as tapping OK.
                etfiltro.EditorAction += (sender, e2) =>
                {

                    if (e2.ActionId == ImeAction.Send)
                    {
                        btok.PerformClick();
                    }
                };

                btok.Click += delegate
                {
                    Act.HideKeyBoard(etfiltro);
                    gd.Dismiss();
                    // Empty text clears the search and falls back to the TO filter. Otherwise an
                    // event matches when the term appears, ignoring case, anywhere in its name, a
                    // "#", the tournament name and the category name joined together; for example,
                    // "COPA" matches a tournament named "Copa Sul".
                    if (etfiltro.Text == "")
                    {
                        EmitirRalroZaAct.Currentx.EventosAdp.SetFiltro(null, "TO", "", false);
                    }
                    else
                    {
                        EmitirRalroZaAct.Currentx.EventosAdp.SetFiltro(w=>(w.No + "#" + w.TorneioNome + w.CategoriaNome).ToLower().IndexOf(etfiltro.Text.ToLower()) >= 0, "PE", etfiltro.Text, false);
                    }
                };
                btcancel.Click += delegate
                {
                    Act.HideKeyBoard(etfiltro);
                    gd.Dismiss();
                    // Cancel clears a search only if one was active, so cancelling without a
                    // search leaves the current filter untouched.
                    if (EmitirRalroZaAct.Currentx.EventosAdp.FiltroPesquisaEvento != "")
                    {
                        EmitirRalroZaAct.Currentx.EventosAdp.SetFiltro(null, "TO", "", false);
                    }
                };

                gd.SetContentView(viewgdialog);
                gd.SetCanceledOnTouchOutside(true);

                // Also runs when the dialog closes from a touch outside, which skips both button
                // handlers.
                gd.DismissEvent += (s, e) =>
                {
                    Act.HideKeyBoard(etfiltro);
                };

                gd.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90), -1);

                Act.ShowKeyBoard(etfiltro);

            }
            catch (Exception ex)
            {
                // A failure while building or showing the dialog is reported through
                // GDialog.ShowErrorx instead of propagating to the tap that opened it.
                GDialog.ShowErrorx(ex, "Erro Informando Cliente");
            }

        }


    }
}
