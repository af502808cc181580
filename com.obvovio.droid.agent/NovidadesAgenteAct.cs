/*
 * Portrait-only activity that gives its base PaginaPublicaAct the page novidadesagente.html and
 * the title Novidades.
 */
using Android.App;
using Android.Content.PM;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Novidades", ScreenOrientation = ScreenOrientation.Portrait)]
    public class NovidadesAgenteAct : PaginaPublicaAct
    {
        protected override string Pagina { get { return "novidadesagente.html"; } }
        protected override string Titulo { get { return "Novidades"; } }
    }
}
