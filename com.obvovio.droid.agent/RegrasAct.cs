/*
 * Supplies the page name and title that PaginaPublicaAct loads: the public site's rules page,
 * titled Regras.
 */
using Android.App;
using Android.Content.PM;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Regras", ScreenOrientation = ScreenOrientation.Portrait)]
    public class RegrasAct : PaginaPublicaAct
    {
        protected override string Pagina { get { return "regras.html"; } }
        protected override string Titulo { get { return "Regras"; } }
    }
}
