/*
 * Feeds a ViewPager with highlight images built from a JSON list saved in the app config under
 * "destaques". LoadItens downloads a fresh list, saves it and then calls RefreshItens, which
 * rebuilds Itens from the saved copy. Each page is an ImageView whose image is downloaded with a
 * cache key made from the URL's MD5 hash, and whose click runs the item's action. Because
 * GetItemPosition returns PositionNone, NotifyDataSetChanged after a refresh makes the pager
 * rebuild its pages.
 */
using Android.Runtime;
using Android.Widget;
using AndroidX.ViewPager.Widget;
using Newtonsoft.Json.Linq;
using BelroVan.Pcl.Dto;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace com.obvovio.droid.agent
{
    public class ViewPagerMainActDestaquesMenuAdp : PagerAdapter
    {
        GActivity Act;
        /// <summary>
        /// Replaced as a whole by RefreshItens rather than edited in place.
        /// </summary>
        public List<GDispatcher> Itens = new List<GDispatcher>();

        /// <summary>
        /// Fills the pager from the saved list right away, before any download.
        /// </summary>
        public ViewPagerMainActDestaquesMenuAdp(GActivity act)
        {
            Act = act;
            RefreshItens();
        }

        public override int Count
        {
            get
            {
                return Itens.Count;
            }
        }
        
        /// <summary>
        /// Creates the page, adds it to the pager and returns the view itself as the page key,
        /// which IsViewFromObject then compares by identity.
        /// </summary>
        public override Java.Lang.Object InstantiateItem(Android.Views.View container, int position)
        {
            var item = Itens[position];
            ImageView imageView = new ImageView(Act);
            Utils.DownloadImagex(
                 item.UrlImagem
                , "cache_destaque_" + Utils.GerarMD5Hash(item.UrlImagem)
                ,
                imageView,
                true
                );
            imageView.SetPadding(10, 0, 0, 0);
            imageView.Click += (s, e) =>
            {
                item.Executar();
            };
            container.JavaCast<AndroidX.ViewPager.Widget.ViewPager>().AddView(imageView);
            return imageView;
        }

        /// <summary>
        /// Each page takes 70% of the pager width, so part of the next image shows.
        /// </summary>
        public override float GetPageWidth(int position)
        {
            return 0.7f;
        }
        public override void DestroyItem(Android.Views.View container, int position, Java.Lang.Object view)
        {
            (container.JavaCast<AndroidX.ViewPager.Widget.ViewPager>()).RemoveView(view as Android.Views.View);
        }

        public override bool IsViewFromObject(Android.Views.View view, Java.Lang.Object obj)
        {
            return view == obj;
        }

        /// <summary>
        /// Reporting every page as gone makes NotifyDataSetChanged rebuild all pages after Itens is
        /// swapped.
        /// </summary>
        public override int GetItemPosition(Java.Lang.Object @object)
        {
            return PositionNone;
        }

        /// <summary>
        /// Does nothing without a resource URL or an agent. On success the list is saved before
        /// RefreshItens reads it back. On failure the saved list stays in place, and a toast
        /// appears only on debug stations.
        /// </summary>
        public async Task LoadItens()
        {
            if (Contexto.Ctx.InitialApiResourceUrl == "" || !Contexto.Ctx.HasAgente)
            {
                return;
            }
            string url = "api/v1/resources/destaques2/cfg.cfg?apptoken=" + Contexto.AppToken;
            try
            {
                RestClient cc = new RestClient(Contexto.Ctx.InitialApiResourceUrl, 10);
                JArray res = await cc.Get<JArray>(url);

                Contexto.Ctx.ConfigApp.Save("destaques", res);
                RefreshItens();
            }
            catch (Exception ex)
            {
                if (Utils.ISDebugEstacao())
                {
                    GToast.Show(ex, "Erro Baixando Destaques\n" + ex.Message + "\n" + Contexto.Ctx.InitialApiResourceUrl + "\n" + url, false, true);
                }
            }
        }

        private void RefreshItens()
        {
            try
            {
                List<GDispatcher> itens = new List<GDispatcher>();

                JArray res = Contexto.Ctx.ConfigApp.Load<JArray>("destaques", null);

                if (res != null)
                {
                    foreach (var item in res)
                    {
                        try
                        {
                            // A padraoAgenteId of 0 targets every agent; otherwise it must equal
                            // the logged agent's pattern id. For example, an entry with 3 is
                            // skipped for an agent with 5.
                            if ((int)item["padraoAgenteId"] == 0 || (int)item["padraoAgenteId"] == Contexto.Ctx.PadraoAgenteLogado.PadraoAgenteId)
                            {
                                // An empty urlClick opens the image full page; any other value
                                // opens that URL in a web view.
                                if (item["urlClick"].ToString() == "")
                                {
                                    itens.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Destaque, item["titulo"].ToString(), 0, "",
                                        () =>
                                        {
                                            Utils.ShowPageFull(item["imagem"].ToString(), Contexto.TopActivity);
                                        }, () => 
                                        {
                                            // The visibility callback shows the item only while an
                                            // agent is present.
                                            return Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.HasAgente);
                                        }, false, item["imagem"].ToString()));
                                }
                                else
                                {
                                    itens.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Destaque, item["titulo"].ToString(), 0, "",
                                        () =>
                                        {
                                           Utils.OpenWebViewx(item["urlClick"].ToString(), "", Contexto.TopActivity);
                                        }, () =>
                                        {
                                            return Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.HasAgente);
                                        }, false, item["imagem"].ToString()));
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // An error in one entry skips only that entry; the remaining entries
                            // still load.
                            if (Utils.ISDebugEstacao())
                            {
                                GToast.Show(ex, "load destaques " + Utils.SerializeToString(item, Newtonsoft.Json.Formatting.None), true, true);
                            }
                        }
                    }
                }


                // The new list is built in full before it is swapped in, so a failure above leaves
                // the previous Itens shown.
                Itens = itens;
                NotifyDataSetChanged();
            }
            catch (Exception ex)
            {
                if (Utils.ISDebugEstacao())
                {
                    GToast.Show("02-" + ex.Message + " " + ex.StackTrace, true);
                }
            }
        }
    }
}
