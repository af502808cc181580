using System;
using Android.Views;
using Android.Widget;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// Date range bound to a button: the button shows the range, and a tap opens a dialog with a
	/// start and an end date, each kept between min and max, with at most maxdias days between them.
	/// </summary>
	public class PeriodoPicker
	{
		private GActivity act;
		private Button b;
		private DateTime min;
		private DateTime max;
		private int maxdias;
		private string l;
		private Action mudou;

		public DateTime DataInicial;
		public DateTime DataFinal;

		public PeriodoPicker(GActivity act, Button b, DateTime inicial, DateTime final, DateTime min, DateTime max, int maxdias, string label = "Período", Action mudou = null)
		{
			this.act = act;
			this.b = b;
			this.DataInicial = inicial;
			this.DataFinal = final;
			this.min = min;
			this.max = max;
			this.maxdias = maxdias;
			this.l = label;
			this.mudou = mudou;
			SetLabel();
			this.b.Click += (s, e) =>
			{
				this.Show();
			};
		}

		/// <summary>
		/// Where-clause for the range on the field cpo, from the start of the first day to the end of
		/// the last. With datahora the bounds are written with their times.
		/// </summary>
		public string GetBetween(string cpo, bool datahora = false)
		{
			if (datahora)
			{
				return cpo + " >= '" + DataInicial.Date.ToString("yyyy/MM/dd HH:mm:ss") + "' and " + cpo + " <= '" + DataFinal.Date.AddDays(1).AddSeconds(-1).ToString("yyyy/MM/dd HH:mm:ss") + "' ";
			}
			return DataInicial.ToSqlBetween(cpo, DataFinal);
		}

		private void SetLabel()
		{
			b.Text = DataInicial.ToString("dd/MM/yyyy") + " - " + DataFinal.ToString("dd/MM/yyyy");
		}

		private void Show()
		{
			GDialog gd = new GDialog(act);
			View lay = act.LayoutInflater.Inflate(Resource.Layout.PeriodoPicker, null);
			lay.FindViewById<TextView>(Resource.Id.tvlabel).Text = l;
			var dpini = new DataPicker(act, lay.FindViewById<Button>(Resource.Id.btinicial), DataInicial, min, max, "Data Inicial");
			var dpfim = new DataPicker(act, lay.FindViewById<Button>(Resource.Id.btfinal), DataFinal, min, max, "Data Final");
			lay.FindViewById<Button>(Resource.Id.btconfirmar).Click += (s, e) =>
			{
				var ini = dpini.Value.Date;
				var fim = dpfim.Value.Date;
				if (fim < ini)
				{
					GToast.Show("A data final é anterior à inicial.", true);
					return;
				}
				if (fim.Subtract(ini).TotalDays > maxdias)
				{
					GToast.Show("O período pode ter no máximo " + maxdias.ToString() + " dias.", true);
					return;
				}
				DataInicial = ini;
				DataFinal = fim;
				SetLabel();
				gd.Dismiss();
				mudou?.Invoke();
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
