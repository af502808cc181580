using System;
using Android.Views;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// One entry of a menu (main grid, side menus, highlights): its title, icon, the permission it
	/// needs, what it does when chosen and when it shows.
	/// </summary>
	public class GDispatcher
	{
		public enum ENCategoriaMenu { Produto, Funcionalidade, Destaque }

		public ENCategoriaMenu Categoria;
		public string Titulo = "";
		public int Icone = 0;
		/// <summary>
		/// Permission code checked with PermissaoLiberada before the action runs; empty or null
		/// needs none.
		/// </summary>
		public string Permissao = "";
		public Action Acao;
		public Func<ViewStates> VisibilityAcao;
		/// <summary>
		/// When set, the user's password is asked and checked before the action runs.
		/// </summary>
		public bool PedirSenha;
		public string UrlImagem = "";
		/// <summary>
		/// The menu dialog this entry was shown in, closed when the entry is chosen.
		/// </summary>
		public GDialog gdlx;

		public GDispatcher(ENCategoriaMenu categoria, string titulo, int icone, string permissao, Action acao, Func<ViewStates> visibilityacao = null, bool pedirsenha = false, string urlimagem = null)
		{
			Categoria = categoria;
			Titulo = titulo;
			Icone = icone;
			Permissao = permissao ?? "";
			Acao = acao;
			VisibilityAcao = visibilityacao;
			PedirSenha = pedirsenha;
			UrlImagem = urlimagem ?? "";
		}

		public ViewStates Visibility()
		{
			// With no visibility callback, the entry is always shown.
			if (VisibilityAcao == null) return ViewStates.Visible;
			return VisibilityAcao();
		}

		public void Executar()
		{
			try
			{
				if (gdlx != null)
				{
					gdlx.Dismiss();
				}
				if (!Contexto.Ctx.PermissaoLiberada(Permissao))
				{
					GDialog.ShowMessage("Permissão não liberada para " + Titulo + ".", Titulo, "OK");
					return;
				}
				if (PedirSenha)
				{
					Utils.ConfimarSenha(Contexto.TopActivity, Acao, Titulo, "");
					return;
				}
				Acao?.Invoke();
			}
			catch (Exception ex)
			{
				GDialog.ShowErrorx(ex, Titulo, "", false);
			}
		}
	}
}
