/*
 * Describes one filter button: its title, a Tag compared against the events adapter's state, its
 * kind, its on and off icons, and the action run when it is tapped. The icons are given either as
 * remote file names or as drawable ids.
 */
using System;
using Android.Views;
using Android.Content;

namespace com.obvovio.droid.agent
{
    public class EmitirRalroZaFiltrosItem
    {
        public enum ENTipo { Filtro, AoVivo, Modalidade }

        public string Titulo = "";
        public string Tag = "";
        public ENTipo Tipo;
        public string IconeRemOff = "";
        public string IconeRemOn = "";
        public int IconeDrawOff = 0;
        public int IconeDrawOn = 0;
        public Action ClickAcao;
        public Func<ViewStates> VisibilityAcao;

        /// <summary>
        /// Drawable variant: IconeRemOff stays empty, which makes the adapter use these ids.
        /// </summary>
        public EmitirRalroZaFiltrosItem(string t, ENTipo tp,string tag, int iconedrawoff, int iconedrawon, Action clickacao = null, Func<ViewStates> visibilityacao = null)
        {
            Titulo = t;
            Tipo = tp;
            Tag = tag;
            IconeDrawOff = iconedrawoff;
            IconeDrawOn = iconedrawon;
            ClickAcao = clickacao;
            VisibilityAcao = visibilityacao;
        }

        public EmitirRalroZaFiltrosItem(string t, ENTipo tp, string tag, string iconeremoff, string iconeremon, Action clickacao = null, Func<ViewStates> visibilityacao = null)
        {
            Titulo = t;
            Tipo = tp;
            Tag = tag;
            IconeRemOff = iconeremoff;
            IconeRemOn = iconeremon;
            ClickAcao = clickacao;
            VisibilityAcao = visibilityacao;
        }

        /// <summary>
        /// Any exception from the action is swallowed, including the NullReferenceException thrown
        /// when no action was given, so a tap never crashes the list.
        /// </summary>
        public void Executar()
        {
            try
            {
                ClickAcao();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Items without a visibility function are always Visible.
        /// </summary>
        public ViewStates Visibility()
        {
            if (VisibilityAcao == null) return ViewStates.Visible;
            return VisibilityAcao();
        }
    }
}
