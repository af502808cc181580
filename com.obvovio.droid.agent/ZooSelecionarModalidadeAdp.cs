/*
 * Fills a grid with the betting modalities offered on EmitirZooAct.Current, which must be set
 * before the constructor runs. With no active vale, every modality is listed; otherwise only those
 * allowed for the modality of the vale's detail remain. The constructor binds itself to the grid.
 * GetView writes the sigla and name into reused or newly inflated item views.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.ModalidadeZoo;

namespace com.obvovio.droid.agent
{
    public class ZooSelecionarModalidadeAdp : BaseAdapter<ModalidadeZooAux>
    {
        public List<ModalidadeZooAux> itens;

        public ZooSelecionarModalidadeAdp(GridView gv)
        {
            List<ModalidadeZooAux> modalidades = ModalidadeZooAux.LoadModalidades();

            // ValeAtivoIdx 0 means no vale is active; any other value is used as a detail id.
            if (EmitirZooAct.Current.Aposta.ValeAtivoIdx == 0)
            {
                itens = modalidades;
            }
            else
            {
                var valids =EmitirZooDetalheAux.ModalidadesPermitidasParaVale(
                        EmitirZooAct.Current.Aposta.GetDetalheById(EmitirZooAct.Current.Aposta.ValeAtivoIdx).ModalidadeZooId);

                // Filtering keeps the order of LoadModalidades.
                itens = modalidades.Where(e => valids.Contains((ENModalidadeZoo)e.ModalidadeZooId)).ToList();
            }

            gv.Adapter = this;
            this.NotifyDataSetChanged();
        }

        public override long GetItemId(int position) { return position; }
        public override ModalidadeZooAux this[int position] { get { return itens[position]; } }
        public override int Count { get { return itens.Count(); } }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            var it = itens[position];
            // A recycled view is reused as it is, and only its texts and background are rewritten.
            if (cview == null)
                cview = EmitirZooAct.Current.LayoutInflater.Inflate(Resource.Layout.zoo_selecionar_modalidade_item, null);

            var ll = cview.FindViewById<View>(Resource.Id.ll);
            TextView tvSigla = cview.FindViewById<TextView>(Resource.Id.tv_Sigla); tvSigla.Text = it.Sigla;
            TextView tvNome = cview.FindViewById<TextView>(Resource.Id.tv_Nome); tvNome.Text = it.Nome;


                ll.SetBackgroundResource(Resource.Drawable.bk_zoo_simples);


            return cview;
        }
    }
}
