/*
 * List adapter behind AgentePicker's dialog. It shows each agent with a check mark and keeps a
 * working Selecionados list, copied from the list passed in, which row taps and the select-all and
 * select-none icons edit. Every change goes through Mudou, which redraws the rows, raises
 * SelecionadosChanged and shows or hides the two icons. In single mode a tap replaces the choice
 * and then clicks the confirm button, so one tap both picks and confirms.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Content;
using Android.Widget;
using Android.Graphics;
using Android.Media;
using Android.Views;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    public class AgentePickerAdp : BaseAdapter<AgenteWorkForceII>
    {
        private GActivity Act;
        public List<AgenteWorkForceII> Itens = new List<AgenteWorkForceII>();
        /// <summary>
        /// The working choice, kept apart from the caller's list; AgentePicker copies it back only
        /// when confirm passes validation.
        /// </summary>
        public List<AgenteWorkForceII> Selecionados = new List<AgenteWorkForceII>();
        private bool mult;
        private LinearLayout llaux;
        private ImageView ivtodos;
        private ImageView ivnenhum;
        private Button btok;
        public AgentePickerAdp(GActivity actm, List<AgenteWorkForceII> itens, bool multiple, List<AgenteWorkForceII> sels = null, LinearLayout llauxx=null, ImageView ivtodos=null, ImageView ivnenhum = null,Button btok=null)
        {
            Act = actm;
            Itens = itens;
            mult = multiple;
            llaux = llauxx;
            this.ivtodos = ivtodos;
            this.ivnenhum = ivnenhum;
            this.btok = btok;
            // The bar holding the all and none icons is shown only in multiple mode and is gone
            // otherwise.
            if (llaux != null) llaux.Visibility = Utils.ViewStateTrueVisibleFalseGone(multiple);
            if (this.ivtodos != null) ivtodos.Click += (s, e) => {
                Selecionados.Clear();
                // Select-all copies every item, so the counts match and the all icon hides in
                // Mudou.
                Selecionados.AddRange(Itens);
                Mudou();
            };
            if (this.ivnenhum != null) ivnenhum.Click += (s, e) => {
                Selecionados.Clear();
                Mudou();
            };
            if (sels != null) Selecionados.AddRange(sels);
            // Called once here so the icon visibility matches the starting choice before any tap.
            Mudou();
        }

        public override long GetItemId(int position)
        {
            return position;
        }
        /// <summary>
        /// Indexes the full list, because this adapter shows every item without filtering.
        /// </summary>
        public override AgenteWorkForceII this[int position]
        {
            get { return Itens[position]; }
        }
        public override int Count
        {
            get
            {
                return Itens.Count;
            }
        }
        class ViewHolder : Java.Lang.Object
        {
            public AgenteWorkForceII disp;
            public LinearLayout llroot;
            public ImageView ivsel;
            public TextView tvnome;
            public TextView tvid;
        }
        private ViewHolder GetViewHolder(View v)
        {
            return v.Tag as ViewHolder;
        }
        public override View GetView(int position, View cview, ViewGroup parent)
        {
            var desc = Itens[position];
            var cria = cview == null;
            // A recycled view brings its holder through Tag. disp is reset on each bind so the
            // click handler, which is attached only when the view is created, acts on whichever
            // agent the row shows now.
            var h = cria ? new ViewHolder() : GetViewHolder(cview);
            h.disp = desc;
            if (cria)
            {
                cview = Act.LayoutInflater.Inflate(Resource.Layout.picker_agente_item, null);
                h.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                h.llroot.Click += (s, e) => {
                    var vh = GetViewHolder(cview);
                    var ss = vh.disp;
                    // A tap on a row that is already checked unchecks it in both modes. In a
                    // mandatory single picker this leaves the list empty, so the automatic confirm
                    // fails validation and the dialog stays open with a toast.
                    if (Selecionado(ss))
                    {
                        Selecionados.Remove(ss);
                    }
                    else
                    {
                        if (!mult)
                        {
                            Selecionados.Clear();
                        }
                        Selecionados.Add(ss);
                    }
                    Mudou();
                    // A programmatic click runs the confirm handler in AgentePicker, which
                    // validates and closes the dialog.
                    if(!mult && btok!=null)btok.PerformClick();
                };
                h.ivsel = cview.FindViewById<ImageView>(Resource.Id.ivsel);
                h.tvnome = cview.FindViewById<TextView>(Resource.Id.tvnome);
                h.tvid = cview.FindViewById<TextView>(Resource.Id.tvid);
            }
            // Checks are matched by id, so the icon is correct even on a recycled row that last
            // showed another agent.
            if (Selecionado(desc)) {
                h.ivsel.SetImageResource(Resource.Drawable.ckon);
            } else h.ivsel.SetImageResource(Resource.Drawable.ckoff);
            h.tvnome.Text = desc.Nome;
            h.tvid.Text = desc.AgenteId.ToString();
            cview.Tag = h;
            return cview;
        }
        private bool Selecionado(AgenteWorkForceII s)
        {
            // Matches on AgenteId rather than reference, so a default agent passed in as another
            // object still shows as checked.
            return Selecionados.FirstOrDefault(x => (x.AgenteId == s.AgenteId)) != null;
        }
        public delegate void SelecionadosChangedEventHandler(object sender, EventArgs v);
        public event SelecionadosChangedEventHandler SelecionadosChanged;
        private void Mudou()
        {
            NotifyDataSetChanged();
            SelecionadosChanged?.Invoke(this, new EventArgs());
            // The all icon hides when the counts match and the none icon hides when nothing is
            // picked; with 5 items and 5 picked, only the none icon shows.
            if (ivtodos != null) ivtodos.Visibility = Utils.ViewStateTrueVisibleFalseGone(Itens.Count != Selecionados.Count);
            if (ivnenhum != null) ivnenhum.Visibility = Utils.ViewStateTrueVisibleFalseGone(Selecionados.Count !=0);
        }

    }
}
