/*
 * Asks why a print is being repeated, using a dialog with two fixed reasons. ReimpressaoPicker
 * builds the dialog and hands its list to ReimpressaoPickerAdp, which tracks a single chosen
 * string. Tapping a row selects it and clicks OK for the user. OK copies the adapter's choice back
 * and closes the dialog. On any dismissal, a flag decides whether acok or acnao receives the
 * selection.
 */
using System;
using System.Collections.Generic;

using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;

using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	public class ReimpressaoPicker
    {
        GActivity act;
        Action<string> acok;

        Action<string> acfechar;
        public List<string> Itens = new List<string>();
        /// <summary>
        /// Starts as the first reason, so OK succeeds even without a tap.
        /// </summary>
        public string Selecionado = "";

        public ReimpressaoPicker(GActivity act, Action<string> acok, Action<string> acnao)
        {
            this.act = act;

            Itens.Add("Falha de Impressão");
            Itens.Add("Outros");

            Selecionado = Itens[0];

            this.acok = acok;
            this.acfechar = acnao;  
        }

        public void Show()
        {
            GDialog gd = new GDialog(act);

            var v = act.LayoutInflater.Inflate(Resource.Layout.lt_reimpressao_picker, null);

            var lv = (ListView)v.FindViewById(Resource.Id.lv);

            var btok = (Button)v.FindViewById(Resource.Id.btok);

            var btfechar = (Button)v.FindViewById(Resource.Id.btfechar);

            // The adapter receives the current choice, and OK reads the adapter's value back.
            var teadp = new ReimpressaoPickerAdp(act, Itens, btok, Selecionado);
            lv.Adapter = teadp;

            // Set only by OK. Closing through the close button or any other dismissal leaves it
            // false, which sends the result to acfechar.
            bool sel = false;

            v.FindViewById<Button>(Resource.Id.btok).Click += (s, e) =>
            {
                // An empty choice keeps the dialog open and shows a toast instead.
                if(teadp.Selecionado == "")
                {
                    GToast.Show("Selecione uma opção.");
                    return;
                }

                Selecionado = teadp.Selecionado;

                sel = true;

                gd.Dismiss();
            };

            v.FindViewById<Button>(Resource.Id.btfechar).Click += (s, e) =>
            {
                gd.Dismiss();
            };


            gd.SetContentView(v);

            gd.Show(GravityFlags.Center, -1, -1, -1, -1);


            // This handler runs on every dismissal, whatever caused it. Registering it right after
            // Show is enough, because a dismissal can only come from a later user action.
            gd.DismissEvent += (s, e) =>
            {
                if(sel)
                {
                    if (acok != null) acok(Selecionado);
                }
                else
                {
                    // On this path Selecionado still holds the value it had before the dialog
                    // opened, because it is only updated by OK.
                    if (acfechar != null) acfechar(Selecionado);
                }
                
            };
        }
    }

    /// <summary>
    /// Single-choice adapter over plain strings. The selected row shows the checked icon, and a tap
    /// both selects the row and clicks OK.
    /// </summary>
    public class ReimpressaoPickerAdp : BaseAdapter<string>
    {
        GActivity act;
        public List<string> Itens = new List<string>();
        public string Selecionado ;

        

        Button btok;

        public ReimpressaoPickerAdp(GActivity actx, List<string> itens, Button btokk, string sel)

        {
            act = actx;
            Itens = itens;
            btok = btokk;

            Selecionado = sel;

        }

        public override long GetItemId(int position)
        {
            return position;
        }

        public override string this[int position]
        {
            get
            {
                return Itens[position];
            }
        }

        public override int Count
        {
            get
            {
                return Itens.Count;
            }
        }

        ViewHolder GetViewHolder(View v)
        {
            return v.Tag as ViewHolder;
        }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            string disp = Itens[position];
            bool novo = cview == null;

            ViewHolder holder = novo ? new ViewHolder() : GetViewHolder(cview);
            holder.disp = disp;

            if (novo)
            {
                cview = act.LayoutInflater.Inflate(Resource.Layout.lt_reimpressao_opcao_item,
                        null);

                holder.llroot = (LinearLayout)cview.FindViewById(Resource.Id.llroot);
                // One tap selects the row and triggers OK, so choosing and confirming happen
                // together.
                holder.llroot.Click += (s, e) =>
                {
                    // Read from the holder at tap time so that recycled rows report the item they
                    // currently show.
                    var ms = GetViewHolder(cview).disp;

                    Selecionado = ms;

                    Mudou();

                    if (btok != null) btok.PerformClick();
                };


                holder.ivsel = (ImageView)cview.FindViewById(Resource.Id.ivsel);

                holder.tvnome = (TextView)cview.FindViewById(Resource.Id.tvnome);
            }

            if (Selecionadox(disp))
            {
                holder.ivsel.SetImageResource(Resource.Drawable.select_chk);
            }
            else
            {
                holder.ivsel.SetImageResource(Resource.Drawable.select_chkn);
            }

            holder.tvnome.Text = disp;

            cview.Tag = holder;

            return cview;
        }

        /// <summary>
        /// Exact string comparison, so only the row whose text equals Selecionado is shown as
        /// checked.
        /// </summary>
        bool Selecionadox(string s)
        {
            return Selecionado == s;
        }

        public delegate void SelecionadosChangedEventHandler(object sender, EventArgs v);

        public event SelecionadosChangedEventHandler SelecionadosChanged;

        /// <summary>
        /// Redraws every row so the checked icon moves, then notifies any SelecionadosChanged
        /// listeners.
        /// </summary>
        private void Mudou()
        {
            NotifyDataSetChanged();

            if (SelecionadosChanged != null)
            {
                SelecionadosChanged(this, new EventArgs());
            }
        }

        class ViewHolder : Java.Lang.Object
        {
            public string disp;
            public LinearLayout llroot;
            public ImageView ivsel;
            public TextView tvnome;
        }
    }
}
