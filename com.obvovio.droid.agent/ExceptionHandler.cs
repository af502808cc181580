/*
 * Declares an ExtracaoWorkForce variant that adds a Tipo field, and CloseAct, an activity that
 * finishes itself as soon as it is created.
 */
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using static com.obvovio.droid.agent.Contexto;


using Android.Graphics;

namespace com.obvovio.droid.agent
{
	public class ExtracaoWorkForceAux : ExtracaoWorkForce
	{
		public Extracao.ENTipo Tipo;
	}
	[Activity(Label = "", ScreenOrientation = ScreenOrientation.Portrait)]
	public class CloseAct : Activity
	{
		protected override void OnCreate(Bundle bundle)
		{
			base.OnCreate(bundle);
			this.Finish();
		}
	}
}
