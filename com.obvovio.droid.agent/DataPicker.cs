/*
 * Binds a Button to a date choice. The button shows the current Value as dd/MM/yyyy, and a click
 * opens a GDialog holding a DatePicker limited to the configured range. Confirming copies the
 * picker's date into Value and refreshes the button text; cancelling leaves Value unchanged.
 */
using Android.App;
using Android.Widget;
using Android.Views;
using Java.Interop;
using System;

namespace com.obvovio.droid.agent
{
    public class DataPicker
    {
        private string l;
        private GActivity act;
        private Button b;
        private DateTime min;
        private DateTime max;

        public DateTime Value;

        public DataPicker(GActivity act, Button b, DateTime v, DateTime min, DateTime max, string label = "Data")
        {
            this.act = act;
            this.l = label;
            this.b = b;
            this.Value = v;
            this.min = min.Date;
            // Stretched to the last second of the max day (23:59:59), so the whole final day stays
            // selectable.
            this.max = max.Date.AddDays(1).AddSeconds(-1);

            this.b.Text = this.Value.ToString("dd/MM/yyyy");
            // Attached once here. Show builds a fresh layout and dialog on every click, so the
            // confirm and cancel handlers do not pile up.
            this.b.Click += (s, e) =>
            {
                this.Show();
            };
        }

        private DataPicker dpmin;

        private void Show()
        {
            GDialog gd = new GDialog(this.act);
            View lay = this.act.LayoutInflater.Inflate(Resource.Layout.DataPicker, null);
            lay.FindViewById<TextView>(Resource.Id.tvlabel).Text = this.l;

            DatePicker dp = lay.FindViewById<DatePicker>(Resource.Id.dpdata);
            var dat1 = new DateTime(1970, 1, 1);
            try
            {
                // When dpmin is set, that picker's date replaces min both as the lower bound and
                // as the floor for Value. A Value below the floor is raised to it before the
                // picker is initialised.
                if (this.dpmin == null)
                {
                    if (this.Value < this.min) this.Value = this.min;

                    // Android's DatePicker takes its bounds as milliseconds counted from
                    // 1970-01-01.
                    dp.MinDate = (long)this.min.Subtract(dat1).TotalMilliseconds;
                }
                else
                {
                    if (this.Value < this.dpmin.Value.Date) this.Value = this.dpmin.Value.Date;

                    dp.MinDate = (long)this.dpmin.Value.Subtract(dat1).TotalMilliseconds;
                }


                dp.MaxDate = (long)this.max.Subtract(dat1).TotalMilliseconds;

                dp.DateTime = this.Value;
                // Android months are zero-based, hence Month - 1.
                dp.Init(this.Value.Year, this.Value.Month - 1, this.Value.Day, null);
            }
            catch (Exception er)
            {
                // A failure while setting the bounds only shows a toast with the label; the dialog
                // still opens.
                GToast.Show(er.Message + " " + this.l);
            }

            lay.FindViewById<Button>(Resource.Id.btconfirmar).Click += (s, e) =>
            {
                this.Value = dp.DateTime;
                this.b.Text = this.Value.ToString("dd/MM/yyyy");
                gd.Dismiss();
            };
            lay.FindViewById<Button>(Resource.Id.btcancelar).Click += (s, e) =>
            {
                gd.Dismiss();
            };
            gd.SetContentView(lay);
            gd.Show(GravityFlags.Center, -1, 20);
        }
    }
}
