/*
 * Portrait-only activity that gives its base PaginaPublicaAct the page novidadessupervisor.html
 * and the title Novidades.
 */
using Android.App;
using Android.Content.PM;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Novidades", ScreenOrientation = ScreenOrientation.Portrait)]
    public class NovidadesSupervisorAct : PaginaPublicaAct
    {
        protected override string Pagina { get { return "novidadessupervisor.html"; } }
        protected override string Titulo { get { return "Novidades"; } }
    }
}
