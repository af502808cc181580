/*
 * Lists the detail entries of the accounting record held by the activity (act.Cpc.Pc.Detalhes),
 * optionally filtered by event type, and handles taps that mark or unmark an entry as executed. A
 * tap goes to ClicouDetalhe, which checks permissions and type rules. It then either changes the
 * entry directly or opens a dialog (Marcar or Desmarcar) whose OK button calls ResolveMarcar or
 * ResolveDesmarcar. Each path that changes an entry edits it in place and then calls
 * act.Cpc.Calcular().
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Content;
using Android.Graphics;
using Android.OS;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;
using Android.Text;
using BelroVan.Pcl.Dto;
using Newtonsoft.Json;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// Keeps no copy of the data: every Count, indexer and GetView call reads the activity's
	/// current record.
	/// </summary>
	public class CriarPrestacaoContasDetalheAdp : BaseAdapter<BelroVan.Pcl.Dto.PrestacaoContasDetalhe>
	{
		private CriarPrestacaoContasAct act;

		public static Android.Graphics.Color CorVermelho = Android.Graphics.Color.ParseColor("#e81b00");
		public static Android.Graphics.Color CorVerde = Android.Graphics.Color.ParseColor("#738b28");

		public CriarPrestacaoContasDetalheAdp(CriarPrestacaoContasAct act)
		{
			this.act = act;
		}
  
		/// <summary>
		/// Returns the full list when act.evtfiltrado is 0, otherwise a new list of the entries
		/// whose EventoTesourariaId matches it. For example, with filter 5 and entries of ids 3, 5,
		/// 5, Count is 2 and this[1] is the third entry. Count and the indexer rebuild this list on
		/// every call, so positions always refer to the filtered order.
		/// </summary>
		List<BelroVan.Pcl.Dto.PrestacaoContasDetalhe> DetalhesFiltrados()
		{
			if (act.evtfiltrado != 0)
				return act.Cpc.Pc.Detalhes.Where(x => x.EventoTesourariaId == act.evtfiltrado).ToList();
			return act.Cpc.Pc.Detalhes;
		}

		public override int Count { get { return DetalhesFiltrados().Count(); } }
		public override BelroVan.Pcl.Dto.PrestacaoContasDetalhe this[int position]
		{
			get { return DetalhesFiltrados()[position]; }
		}

		public override long GetItemId(int position)
		{
			return position;
		}

		/// <summary>
		/// Reuses the recycled row through the holder stored in its Tag. curstp records the last
		/// step reached, so an exception shows a toast naming that step instead of propagating, and
		/// the row is returned as it stands.
		/// </summary>
		public override View GetView(int position, View cview, ViewGroup parent)
		{
			string curstp = "a01";
			bool isnew = cview == null;
			var pcd = this[position];
			try
			{
				curstp = "a02";
				PrestacaoContasDetalheViewHolder holder = null;
				if (isnew)
				{
					curstp = "a03";
					cview = act.LayoutInflater.Inflate(Resource.Layout.criar_prestacao_contas_detalhe_item, null);
					holder = new PrestacaoContasDetalheViewHolder();
					cview.Tag = holder;

					holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot_det);
					holder.tvdata = cview.FindViewById<TextView>(Resource.Id.tvdata);
					holder.tvdocumento = cview.FindViewById<TextView>(Resource.Id.tvdocumento);
					holder.tvhistorico = cview.FindViewById<TextView>(Resource.Id.tvhistorico);
					holder.tvvalor = cview.FindViewById<TextView>(Resource.Id.tvvalor);
					holder.tvobservacao = cview.FindViewById<TextView>(Resource.Id.tvobservacao);
					holder.tvvalidado = cview.FindViewById<TextView>(Resource.Id.tvvalidado);
				}
				else
				{
					curstp = "a05";
					holder = (PrestacaoContasDetalheViewHolder)cview.Tag;
				}
				curstp = "a06";
				holder.d = pcd;

				var resumo = act.Cpc.Pc.Resumos.FirstOrDefault(x => x.EventoTesourariaId == pcd.EventoTesourariaId);
				// True when this row continues the previous row's document: same non-empty
				// Documento and same date. Position 0 is always false, so the first row always
				// shows its date and document.
				var omesmodoc = !(position == 0 || pcd.Documento == "" || pcd.Documento != this[position - 1].Documento || pcd.Data.Date != this[position - 1].Data.Date);

				// Invisible rather than Gone, so continuation rows keep their column layout while
				// hiding the repeated date and document.
				holder.tvdata.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(!omesmodoc);
				holder.tvdocumento.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(!omesmodoc);
				holder.tvobservacao.Visibility = Utils.ViewStateTrueVisibleFalseGone(pcd.Observacao.Length != 0);

				holder.tvdata.Text = pcd.Data.ToString("dd/MM/yy");
				holder.tvdocumento.Text = pcd.Documento;
				// Continuation rows show the capitalized history of the summary for the same event
				// type instead of the entry's own history.
				holder.tvhistorico.Text = omesmodoc ? resumo.Historico.Capitalize() : pcd.Historico;
				holder.tvvalor.Text = pcd.Valor.ToString("#,##0.00");
				holder.tvobservacao.Visibility = Utils.ViewStateTrueVisibleFalseGone(pcd.Observacao != "");
				holder.tvobservacao.Text = pcd.Observacao;

				// The marker view is visible only for entries not yet executed.
				holder.tvvalidado.Visibility = Utils.ViewStateTrueVisibleFalseGone(!pcd.Executado);

				curstp = "a99";
			}
			catch (Exception ex)
			{
				GToast.Show("Erro Load " + ex.Message + " " + curstp, true);
			}
			return cview;
		}


		private PrestacaoContasDetalheViewHolder GetViewHolder(View v)
		{
			return v.Tag as PrestacaoContasDetalheViewHolder;
		}

		/// <summary>
		/// Derives from Java.Lang.Object because View.Tag in Xamarin.Android holds Java objects.
		/// </summary>
		private class PrestacaoContasDetalheViewHolder : Java.Lang.Object
		{
			public PrestacaoContasDetalhe d;
			public LinearLayout llroot;
			public TextView tvdata;
			public TextView tvdocumento;
			public TextView tvhistorico;
			public TextView tvvalor;
			public TextView tvobservacao;
			public TextView tvvalidado;

		}

  
		/// <summary>
		/// Does nothing unless the current context has a supervisor.
		/// </summary>
		public static void ClicouDetalhe(CriarPrestacaoContasAct act, PrestacaoContasDetalhe d)
		{

			if (!Contexto.Ctx.HasSupervisor)
				return;


			// Entries whose history contains the "#D:C#" marker are shared bets and cannot be
			// changed here.
			if (d.Historico.IndexOf("#D:C#") != -1)
			{
				GToast.Show("Aposta compartilhada - não permitido desmarcar");
				return;
			}

			// Internal entries are either reset or marked through the value dialog. Non-internal
			// entries are validated or unvalidated against their original value.
			if (d.Interno)
			{
				// Unmarking an internal entry zeroes its value and clears its observation without
				// asking for a reason.
				if (d.Executado)
				{
					d.Valor = 0;
					d.Executado = false;
					d.Observacao = "";
					act.Cpc.Calcular();
					return;
				}

				// These two checks make the withdrawal and supply types mutually exclusive. A type
				// of one group cannot be marked while any entry of the other group holds a
				// non-zero value.
				if (d.EventoTesourariaId == (int) BelroVan.Pcl.Dto.EventoTesouraria.ENTipo.RetiradaEspecie ||
				    d.EventoTesourariaId == (int) BelroVan.Pcl.Dto.EventoTesouraria.ENTipo.RetiradaBonus)
				{
					if (act.Cpc.Pc.Detalhes.Where(x => (
					                                    x.EventoTesourariaId ==
					                                    (int) BelroVan.Pcl.Dto.EventoTesouraria.ENTipo
						                                    .SuprimentoEspecie ||
					                                    x.EventoTesourariaId ==
					                                    (int) BelroVan.Pcl.Dto.EventoTesouraria.ENTipo.SuprimentoBonus)
					                                   && x.Valor != 0).Count() > 0)
					{
						GToast.Show("Já Existe Suprimento na P.Contas");
						return;
					}

					//Suprimento e Retirada não podem na mesma prestação de contas
				}

				if (d.EventoTesourariaId == (int) BelroVan.Pcl.Dto.EventoTesouraria.ENTipo.SuprimentoEspecie ||
				    d.EventoTesourariaId == (int) BelroVan.Pcl.Dto.EventoTesouraria.ENTipo.SuprimentoBonus)
				{
					if (act.Cpc.Pc.Detalhes.Where(x => (
					                                    x.EventoTesourariaId ==
					                                    (int) BelroVan.Pcl.Dto.EventoTesouraria.ENTipo
						                                    .RetiradaEspecie ||
					                                    x.EventoTesourariaId ==
					                                    (int) BelroVan.Pcl.Dto.EventoTesouraria.ENTipo.RetiradaBonus)
					                                   && x.Valor != 0).Count() > 0)
					{
						GToast.Show("Já Existe Retirada na P.Contas");
						return;
					}
				}

				Marcar(act, d);
			}
			else
			{
				// The CambioPremio type is unvalidated at once with a fixed observation and zero
				// value. Other types need a reason through the Desmarcar dialog, which keeps the
				// value.
				if (d.Executado)
				{
					if (d.EventoTesourariaId == (int) BelroVan.Pcl.Dto.EventoTesouraria.ENTipo.CambioPremio)
					{
						d.Executado = false;
						d.Valor = 0;
						d.Observacao = "NAO VALIDOU O PREMIO";
						act.Cpc.Calcular();
					}
					else
						Desmarcar(act, d, false);
					return;
				}

				// Re-validating restores the value of the InitialPc entry with the same
				// LancamentoTesourariaId, so the amount comes from the record as first loaded.
				d.Executado = true;
				d.Valor = act.Cpc.InitialPc.Detalhes.Find(e => e.LancamentoTesourariaId == d.LancamentoTesourariaId)
					.Valor;
				d.Observacao = "";
				act.Cpc.Calcular();
			}
		}


		/// <summary>
		/// Opens a dialog to enter an amount and an observation for an internal entry. The OK
		/// button stays hidden until the input is acceptable.
		/// </summary>
		static void Marcar(CriarPrestacaoContasAct act, PrestacaoContasDetalhe d)
		{
			var curstp = "01";
			try
			{
				var ad = new GDialog(act);
				var vv = act.LayoutInflater.Inflate(Resource.Layout.criar_prestacao_contas_detalhe_dialog, null);

				curstp = "02";
				var tvtitulo = vv.FindViewById<TextView>(Resource.Id.tvtitulo);
				var etvl = vv.FindViewById<EditText>(Resource.Id.etvl);
				var ivlambulsx = vv.FindViewById<ImageView>(Resource.Id.ivlambulsx);
				var etobservacao = vv.FindViewById<EditText>(Resource.Id.etobservacao);
				var btok = vv.FindViewById<Button>(Resource.Id.btok);
				var btcancelar = vv.FindViewById<Button>(Resource.Id.btcancelar);


				curstp = "03";
				// An observation is required for every type except the four withdrawal and supply
				// types.
				var obsobrigatoria = !(d.EventoTesourariaId == (int)BelroVan.Pcl.Dto.EventoTesouraria.ENTipo.RetiradaBonus ||
				                                  d.EventoTesourariaId == (int)BelroVan.Pcl.Dto.EventoTesouraria.ENTipo.RetiradaEspecie ||
				                                  d.EventoTesourariaId == (int)BelroVan.Pcl.Dto.EventoTesouraria.ENTipo.SuprimentoBonus ||
				                                  d.EventoTesourariaId == (int)BelroVan.Pcl.Dto.EventoTesouraria.ENTipo.SuprimentoEspecie);
				var tp = (BelroVan.Pcl.Dto.EventoTesouraria.ENTipo) d.EventoTesourariaId;
				curstp = "04";
				tvtitulo.Text = "Adicionando na P.Contas: " + tp.ToString().Capitalize();
				// Shows the absolute value, because ResolveMarcar may have stored it negated.
				etvl.Text = d.Valor == 0 ? "" : d.Valor.Abs().ToString("n2");
				etobservacao.Text = d.Observacao;
				btok.Visibility = ViewStates.Invisible;

				curstp = "05";
				etvl.SetFilters(new IInputFilter[] { new DecimalInputFilter(10, 2) });
				etvl.TextChanged += delegate
				{
					// The same visibility rule is evaluated in both text handlers, so editing
					// either field updates the OK button.
					btok.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(etvl.Text.ToDecimal() != 0 && (etobservacao.Text != "" || !obsobrigatoria));
				};
				// Enter (the Send action) acts as OK only when OK is currently visible.
				etvl.EditorAction += (object sender, TextView.EditorActionEventArgs e2) => {
					if (e2.ActionId == Android.Views.InputMethods.ImeAction.Send) //Enter
					{
						if (btok.Visibility == ViewStates.Visible)
						{
							btok.PerformClick();
						}
					}
				};

				curstp = "06";
				etobservacao.SetFilters(new IInputFilter[] { new Android.Text.InputFilterAllCaps() });
				etobservacao.TextChanged += delegate
				{
					btok.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(etvl.Text.ToDecimal() != 0 && (etobservacao.Text != "" || !obsobrigatoria));
				};
				curstp = "06";
				ivlambulsx.Click += delegate
				{
					etvl.Text = "";
				};

				curstp = "07";
				btok.Click +=
					async delegate
					{
						try
						{
							if (obsobrigatoria && etobservacao.Text == "")
							{
								GToast.Show("Informe a observação");
							}

							if (etvl.Text.ToDecimal() <= 0)
							{
								GToast.Show("Informe o valor");
							}

							act.HideKeyBoard(etobservacao);
							// ResolveMarcar repeats the positive-value check and keeps the dialog
							// open if it fails.
							ResolveMarcar(act, ad, d, etobservacao.Text, etvl.Text.ToDecimal());
						}
						catch (Exception ex)
						{
							act.HideProgressDialog();
							GDialog.ShowErrorx(ex);
						}
					};

				curstp = "08";
				btcancelar.Click += delegate { ad.Dismiss(); };

				curstp = "09";
				ad.SetContentView(vv);
				ad.SetCanceledOnTouchOutside(true);
				ad.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90));

				act.ShowKeyBoard(etvl);

				curstp = "10";
				// The keyboard is hidden however the dialog is closed: OK, cancel or a touch
				// outside.
				ad.DismissEvent += delegate { act.HideKeyBoard(etvl); };

				curstp = "99";
			}
			catch (Exception ex)
			{
				GDialog.ShowErrorx(act, ex, curstp);
			}
		}

		/// <summary>
		/// Requires vl &gt; 0, otherwise shows a toast and leaves the dialog open. Case 8 and the
		/// two withdrawal types store the amount negated. For example, 50 entered for RetiradaBonus
		/// is stored as -50, while any other type stores 50.
		/// </summary>
		static void ResolveMarcar(CriarPrestacaoContasAct act, GDialog ad, PrestacaoContasDetalhe d, string obs, decimal vl)
		{
			if (vl > 0)
			{
				var multp = 1;
				switch (d.EventoTesourariaId)
				{
					case 8:
						multp = -1;
						break;
					case (int)BelroVan.Pcl.Dto.EventoTesouraria.ENTipo.RetiradaEspecie:
						multp = -1;
						break;
					case (int)BelroVan.Pcl.Dto.EventoTesouraria.ENTipo.RetiradaBonus:
						multp = -1;
						break;
					default:
						break;
				}
				d.Valor = vl * multp;
				d.Executado = true;
				d.Observacao = obs;
				act.Cpc.Calcular();

				ad.Dismiss();
				return;
			}

			GToast.Show("Informe o Valor");
		}

		/// <summary>
		/// Asks for the reason for unvalidating an entry. OK is visible only while the observation
		/// is non-empty.
		/// </summary>
		static void Desmarcar(CriarPrestacaoContasAct act, PrestacaoContasDetalhe d, bool executando)
		{
			var curstp = "01";
			try
			{
				var ad = new GDialog(act);
				var vv = act.LayoutInflater.Inflate(Resource.Layout.criar_prestacao_contas_detalhe_dialog2, null);

				curstp = "02";
				var tvtitulo = vv.FindViewById<TextView>(Resource.Id.tvtitulo);
				var etobservacao = vv.FindViewById<EditText>(Resource.Id.etobservacao);
				var btok = vv.FindViewById<Button>(Resource.Id.btok);
				var btcancelar = vv.FindViewById<Button>(Resource.Id.btcancelar);

				curstp = "03";
				var tp = (BelroVan.Pcl.Dto.EventoTesouraria.ENTipo)d.EventoTesourariaId;
				curstp = "04";
				tvtitulo.Text = "Removendo da P.Contas (" + d.Historico + ") ";
				etobservacao.Text = d.Observacao;
				btok.Visibility = ViewStates.Invisible;

				curstp = "06";
				etobservacao.SetFilters(new IInputFilter[] { new Android.Text.InputFilterAllCaps() });
				etobservacao.TextChanged +=
					delegate
					{
						btok.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(etobservacao.Text != "");
					};

				curstp = "07";
				btok.Click +=
					async delegate
					{
						try
						{
							if (etobservacao.Text == "")
							{
								GToast.Show("Informe a observação");
							}
							act.HideKeyBoard(etobservacao);
							ResolveDesmarcar(act, ad, d, etobservacao.Text);
						}
						catch (Exception ex)
						{
							act.HideProgressDialog();
							GDialog.ShowErrorx(ex);
						}
					};

				curstp = "08";
				btcancelar.Click += delegate { ad.Dismiss(); };


				curstp = "09";
				ad.SetContentView(vv);
				ad.SetCanceledOnTouchOutside(true);
				ad.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90));
				act.ShowKeyBoard(etobservacao);
				curstp = "10";
				ad.DismissEvent += delegate { act.HideKeyBoard(etobservacao); };
				curstp = "99";
			}
			catch (Exception ex)
			{
				GDialog.ShowErrorx(act, ex, curstp);
			}
		}
		/// <summary>
		/// Clears Executado and stores the reason but leaves Valor unchanged, unlike the direct
		/// reset paths in ClicouDetalhe, which zero it.
		/// </summary>
		static void ResolveDesmarcar(CriarPrestacaoContasAct act, GDialog ad, PrestacaoContasDetalhe d, string obs)
		{
			if (obs.Length > 0)
			{
				d.Executado = false;
				d.Observacao = obs;
				act.Cpc.Calcular();
				
				ad.Dismiss();
				return;
			}

			GToast.Show("Informe o Motivo/Observação");
		}
	}
}
