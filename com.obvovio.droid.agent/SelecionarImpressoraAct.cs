/*
 * Lists the Bluetooth or other printers returned by GPrinter.GetDevices, one row per device name.
 * Each row shows a selected or unselected mark, the device's model, a model settings popup and a
 * test print. Tapping the mark stores the device in Ctx.Impressora. It then closes the screen when
 * the adapter was built with the closing flag, and redraws otherwise.
 */
using System;
using System.Collections.Generic;
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Widget;
using com.obvovio.droid.agent;

using Android.Util;
using Android.Views;
using Android.Text;
using System.Linq;

namespace com.obvovio.droid.agent
{
	[Activity(Label = "Impressoras", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = Android.Content.PM.ConfigChanges.KeyboardHidden)]
	public class SelecionarImpressoraAct : GActivity
	{
		protected override void OnCreate(Bundle bundle)
		{
			try
			{
				base.OnCreate(bundle);

				// Create your application here
				SetContentView(Resource.Layout.selecionarimpressora);

				AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this, null));

				SetTitulo("Impressoras");
				var lista = (ListView)FindViewById(Resource.Id.lv);
				// Passing true makes a printer selection close this screen.
				lista.Adapter = new SelecionarImpressoraAdp(this, true);

			}
			catch (Exception ex)
			{
				GDialog.ShowErrorx(ex);
			}
		}
	}
	class SelecionarImpressoraAdp : BaseAdapter<string>
	{
		/// <summary>
		/// Loads the device names up front. An empty list throws, and the error reaches the catch
		/// in OnCreate, which shows it in a dialog.
		/// </summary>
		public SelecionarImpressoraAdp(GActivity act, bool fIniLocshact)
		{
			Act = act;
			FIniLocshAct = fIniLocshact;

			Itens = GPrinter.GetDevices();
			if (Itens.Count == 0)
			{
				throw new Exception("Nenhuma Impressora Localizada");
			}
		}
		GActivity Act;
		bool FIniLocshAct;
		List<string> Itens = new List<string>();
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
			get { return Itens.Count(); }
		}
		/// <summary>
		/// Inflates a new row for each call and ties each icon to its device name through Tag, so
		/// the click handlers know which printer was used.
		/// </summary>
		public override View GetView(int position, View cview, ViewGroup parent)
		{
			var its = Itens[position];
			cview = Act.LayoutInflater.Inflate(Resource.Layout.selecionarimpressorax, null);
			var ivconfiguracao = cview.FindViewById<ImageView>(Resource.Id.ivconfiguracao);
			ivconfiguracao.Tag = its;
			ivconfiguracao.Click += delegate (object s, EventArgs e)
			{
				var img = (ImageView)s;
				GToast.Show("Selecionou " + img.Tag.ToString());

				Contexto.Ctx.Impressora = img.Tag.ToString();
				// Closes the activity when built for selection. Either way, it redraws the rows so
				// the mark follows Ctx.Impressora.
				if (FIniLocshAct)
				{
					Act.Finish();
				}
				NotifyDataSetChanged();
			};

			if (Contexto.Ctx.Impressora == its)
			{
				ivconfiguracao.SetImageResource(Resource.Drawable.marked);
			}
			else
			{
				ivconfiguracao.SetImageResource(Resource.Drawable.unmarked);
			}

			cview.FindViewById<TextView>(Resource.Id.tvdescricao).Text = its;

			var modelo = "DESCONHECIDO";
			// If the model cannot be loaded, the row shows "DESCONHECIDO" instead of failing.
			try
			{
				modelo = GPrinter.LoadModelo(its).ToString();
			}
			catch (Exception ex0)
			{
				ex0.Nada();
			}

			cview.FindViewById<TextView>(Resource.Id.xtvmodelo).Text = modelo;

			var ivpopupconfig = cview.FindViewById<ImageView>(Resource.Id.ivpopupconfig);
			var ivteste = cview.FindViewById<ImageView>(Resource.Id.ivteste);

			ivpopupconfig.Tag = its;
			ivpopupconfig.Click += delegate (object s, EventArgs e)
			{
				try
				{
					var img = (ImageView)s;
					Utils.ShowPopupModeloImpressora(Act, img.Tag.ToString(), this);

				}
				catch (Exception ex)
				{
					GDialog.ShowErrorx(ex);
				}
			};
			ivteste.Tag = its;
			// Creates a printer object for this device and runs a test print. Creation and
			// printing errors are shown both as a toast and as a dialog.
			ivteste.Click += async delegate (object s, EventArgs e)
			{
				try
				{
					var img = (ImageView)s;

					GToast.Show("Testando " + img.Tag.ToString(), false, ToastLength.Long);
					var pr = GPrinter.Criar(img.Tag.ToString());
					GToast.Show("Testando " + img.Tag.ToString() + " Criou", false, ToastLength.Long);
					await pr.TesteImpressaoz();
				}
				catch (Exception exz)
				{
					GToast.Show("Erro " + exz.Message + " Erro", false, ToastLength.Long);
					GDialog.ShowErrorx(exz);
				}
			};


			return cview;
		}
	}
}
