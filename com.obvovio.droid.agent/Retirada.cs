/*
 * Dialog and printing flow for a retirada. CriarRetirada collects an amount and a note, then posts
 * them with the supervisor, agency, user and printer model to the Retirada endpoint, saves the
 * response and prints its slip. The saved response and the last-document type written here are
 * what SolicitarReimpressao reads to allow a reprint within the configured minute limit.
 * xImprimirRetirada prints a slip and, on failure, offers a retry that calls itself again.
 * EnviarLog tags each log line with the retirada id.
 */
using System;
using System.Threading.Tasks;

using Android.Runtime;
using Android.Text;
using Android.Util;
using Android.Views;
using Android.Widget;
using com.obvovio.droid.agent;

namespace com.obvovio.droid.agent
{
	using Newtonsoft.Json;

	using BelroVan.Pcl.Dto;

	public class Retirada
	{
		public static void CriarRetirada(PainelAgenciaAct act, AgenciaBaseWorkForceII age)
		{
			string st = "a";
			try
			{
				st = "b1";
				GDialog gd = new GDialog(act);
				View view = act.LayoutInflater.Inflate(Resource.Layout.telax_retirada, null);
				st = "b2";
				TextView etv = view.FindViewById<TextView>(Resource.Id.tvtitulo);
				EditText etvl = view.FindViewById<EditText>(Resource.Id.etvl);
				ImageView limparv = view.FindViewById<ImageView>(Resource.Id.ivcleartevb);
				EditText etobs = view.FindViewById<EditText>(Resource.Id.etobs);
				Button btok = view.FindViewById<Button>(Resource.Id.btok);
				Button btfechar = view.FindViewById<Button>(Resource.Id.btfechar);
				st = "b3";
				etvl.Text = "";
				etobs.Text = "";
				// OK stays hidden until the amount parses as greater than zero; the TextChanged
				// handler below toggles it.
				btok.Visibility = ViewStates.Invisible;
				st = "b4";
				limparv.Click += delegate (object s, EventArgs e)
				{
					etvl.Text = "";
				};
				st = "b5";
				etvl.SetFilters(new IInputFilter[]
				{
					new DecimalInputFilter(10, 2)
				});
				etvl.TextChanged += delegate (object s, Android.Text.TextChangedEventArgs e)
				{
					btok.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(etvl.Text.ToDecimal() > 0m);
				};
				// The keyboard Send action on either field acts as OK only while OK is visible, so
				// a zero amount cannot be submitted this way.
				etvl.EditorAction += delegate (object sender, TextView.EditorActionEventArgs e2)
				{
					if (e2.ActionId == Android.Views.InputMethods.ImeAction.Send)
					{
						if (btok.Visibility == ViewStates.Visible)
						{
							btok.PerformClick();
						}
					}
				};
				etobs.EditorAction += delegate (object sender, TextView.EditorActionEventArgs e2)
				{
					if (e2.ActionId == Android.Views.InputMethods.ImeAction.Send)
					{
						if (btok.Visibility == ViewStates.Visible)
						{
							btok.PerformClick();
						}
					}
				};
				st = "b6";
				btok.Click += async delegate (object s, EventArgs e)
				{
					try
					{
						// Clearing the last-document type first means a failure anywhere below
						// leaves no "Retirada" marker, so SolicitarReimpressao will refuse a
						// reprint.
						Contexto.Ctx.SaveTpUltDoc("");
						RetiradaReq req = new RetiradaReq();
						req.SupervisorId = Contexto.Ctx.AuthResp.ConfigsSupervisor.Supervisor.SupervisorId;
						req.AgenciaId = age.AgenciaId;
						req.Observacao = etobs.Text;
						req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
						req.VlRetirada = etvl.Text.ToDecimal();
						req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
						act.HideKeyBoard(etvl);
						act.ShowProgressDialog("", true);
						// The printer check is awaited before the post, so if it throws, no
						// retirada is sent to the server.
						await GPrinter.Criar("").TesteConexaoz();
						RetiradaResp pr = await Contexto.Ctx.RestClient.Post<RetiradaReq, RetiradaResp>("/api/v1/root/Retirada", req, true, null, RestClient.ENCompress.Default);
						act.HideProgressDialog();
						Contexto.Ctx.SaveTpUltDoc("Retirada");
						// The JSON stored under ultimaretiradaresp is what SolicitarReimpressao
						// deserializes later.
						Contexto.Ctx.ConfigApp.Save("ultimaretiradaresp", Utils.SerializeToString(pr, Formatting.None), true);
						await act.ShowDetalhes(true);
						Action iie;
						// The OK option of the success dialog clears both fields for another
						// entry.
						GDialog.ShowOptions(act, "Retirada Registrada Com Sucesso" + Environment.NewLine + "Retirada:" + pr.RetiradaId.ToString(), "Retirada", "OK", iie = delegate ()
						{
							etvl.Text = "";
							etobs.Text = "";
						}, "", null, "", null, 0, 0, false);
						// Print failures are caught inside xImprimirRetirada, so the dialog is
						// still dismissed after a failed print.
						await xImprimirRetirada(pr.RetiradaId, pr.Slip, false);
						gd.Dismiss();
					}
					catch (Exception ex2)
					{
						act.HideProgressDialog();
						GDialog.ShowErrorx(ex2, "", "", false);
					}
				};
				st = "b7";
				btfechar.Click += delegate (object s, EventArgs e)
				{
					act.HideKeyBoard(etvl);
					gd.Dismiss();
				};
				st = "b8";
				gd.SetContentView(view);
				gd.SetCanceledOnTouchOutside(true);
				st = "b8";
				gd.DismissEvent += delegate (object s, EventArgs e)
				{
					act.HideKeyBoard(etvl);
				};
				gd.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90m), -1);
				act.ShowKeyBoard(etvl);
				st = "b9";
				st = "b10";
			}
			catch (Exception ex2)
			{
				GDialog.ShowErrorx(act, ex2, "", "", false);
			}
		}

		public static void SolicitarReimpressao()
		{
			try
			{
				// Each check throws so that every refusal ends in the single error dialog below.
				// For example, with a 10-minute limit and the last document printed 12 minutes
				// ago, 12 > 10 and the reprint is refused.
				if (Contexto.Ctx.LoadTpUltDoc() != "Retirada")
				{
					throw new Exception("Último documento impresso não foi uma retirada.");
				}
				string s = Contexto.Ctx.ConfigApp.Load("ultimaretiradaresp", "", true);
				if (s == "")
				{
					throw new Exception("Última Retirada Não Localizada");
				}
				if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos)
				{
					throw new Exception("Tempo para reimpressão excedido.");
				}
				RetiradaResp ultreq = Utils.DeserializeFromString<RetiradaResp>(s);
				GDialog.ShowOptions("Reimpressão da Última Retirada", "", "Reimprimir", async delegate
				{
					try
					{
						await Retirada.xImprimirRetirada(ultreq.RetiradaId, ultreq.Slip, true);
					}
					catch (Exception ex)
					{
						GDialog.ShowErrorx(ex, "Erro Reimpressão de Retirada", "", false);
					}
				}, "Fechar", delegate
				{
				}, "", null, 0, 0, false);
			}
			catch (Exception ex)
			{
				GDialog.ShowErrorx(ex, "Erro Reimpressão de Retirada", "", false);
			}
		}

		/// <summary>
		/// Prints the slip's Script. On failure it logs the error and offers Repetir, which calls
		/// this method again with reimpressao set to true, so each failed retry offers another;
		/// Desistir only logs.
		/// </summary>
		public static async Task xImprimirRetirada(long id, Slip s, bool reimpressao)
		{
			try
			{
				EnviarLog(id, "Imprimindo Retirada");
				await GPrinter.Criar("").Imprimir(s.Script, false, reimpressao, -1, -1);
			}
			catch (Exception ex)
			{
				EnviarLog(id, "Erro Imprimindo Retirada: " + ex.Message);
				GDialog.ShowOptions("Erro Imprimindo", "Zentrova", "Repetir", async delegate
				{
					EnviarLog(id, "Repetir Impressão Retirada");
					await Retirada.xImprimirRetirada(id, s, true);
				}, "Desistir", delegate
				{
					EnviarLog(id, "Desistiu de Reimpressão Retirada");
				}, "", null, 0, 0, false);
			}
		}

		/// <summary>
		/// The log tag has the form #Retirada_&lt;id&gt;#; for example, id 15 gives #Retirada_15#.
		/// </summary>
		public static void EnviarLog(long retid, string log)
		{
			Contexto.Ctx.Logger.Enviarx(log, "#Retirada_" + retid.ToString() + "#");
		}
	}
}
