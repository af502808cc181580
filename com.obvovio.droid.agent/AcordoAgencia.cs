/*
 * Builds the agency-agreement screens: a popup that lists an agency's agreements, a dialog that
 * checks and posts a new agreement, a reprint of the last one, and printing with a retry prompt.
 * CriarAcordo checks the input against the agent's PadraoAgente limits, or against fixed fallbacks
 * when there is none. After a successful post it stores the serialized response under
 * "ultimoacordoagenciaresp", marks the last document type as "AcordoAgencia" and prints the slip.
 * SolicitarReimpressao relies on that stored state and refuses to reprint unless the type matches,
 * the response exists and the time limit has not passed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Text;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    public class AcordoAgencia
    {
        /// <summary>
        /// Builds one text block per agreement in det.Acordos and shows all the blocks in a single
        /// popup. Each block starts with a blank spacer line and ends with a dashed separator. If
        /// Acordos is empty, the popup opens with no lines.
        /// </summary>
        public static void ShowDetalheAcordo(GActivity act, AgenciaDetalhe det)
        {
           List<string> lt = new List<string>();

           foreach (AgenciaDetalheAcordo acord in det.Acordos)
           {
                lt.Add("  ");
                lt.Add("Emissão.....: " + acord.Emissao.ToString("dd/MM/yy HH:mm"));
                lt.Add("Status......: " + acord.Status.ToString());
                lt.Add("Supervisor..: " + acord.SupervisorNome);
                lt.Add("Sld Hist....: " + (acord.VlSaldoHistorico.ToString("#,##0.00")).Left(12, " "));
                lt.Add("Vl Negociado: " + (acord.VlNegociado.ToString("#,##0.00")).Left(12, " "));
                lt.Add("Inicio Deb..: " + acord.Inicio.ToString("dd/MM/yy"));
                lt.Add("Freq Debitos: " + acord.Frequencia);
                lt.Add("Parcela.....: " + (acord.VlParcela.ToString("#,##0.00")).Left(12, " "));
                lt.Add("Id..........: " + acord.AcordoAgenciaId.ToString());
                // The free-text history is cut by SplitByLength(50), and each piece gets a
                // two-space indent so it sits under the labelled fields.
                foreach (string p in acord.Historico.SplitByLength(50))
                {
                    lt.Add("  " + p);
                }
                
                lt.Add("Id..........: " + acord.AcordoAgenciaId.ToString());
                lt.Add("------------------------------------------------");
           }

            Utils.ShowPopup(act, "Acordos", lt);
         }

         /// <summary>
         /// Inflates and wires the new-agreement dialog for agency age. All handlers are attached
         /// before the negative-balance check below. When that check throws, the dialog is never
         /// shown and the outer catch reports the error.
         /// </summary>
         public static void CriarAcordo(PainelAgenciaAct act, AgenciaBaseWorkForceII age, AgenciaDetalhe det)
         {
             string step = "a";
             try
             {
                step = "b1";
                GDialog gd = new GDialog(act);
                
                View cview = act.LayoutInflater.Inflate(Resource.Layout.AcordoAgencia, null);

                step =  "b2"; 
                TextView tvsaldo = cview.FindViewById<TextView>(Resource.Id.tvsaldo);
                TextView tvsaldovinculado = cview.FindViewById<TextView>(Resource.Id.tvsaldovinculado);
                TextView tvtotal = cview.FindViewById<TextView>(Resource.Id.tvtotal);
                EditText etvlacordo = cview.FindViewById<EditText>(Resource.Id.etvlacordo);
                EditText etvlparcela = cview.FindViewById<EditText>(Resource.Id.etvlparcela);
                RadioGroup rbsemanal = cview.FindViewById<RadioGroup>(Resource.Id.rbsemanal);
                RadioButton rbtpsem = cview.FindViewById<RadioButton>(Resource.Id.rbtpsem);
                RadioButton rbtpqui = cview.FindViewById<RadioButton>(Resource.Id.rbtpquinze);
                RadioButton rbtpmes = cview.FindViewById<RadioButton>(Resource.Id.rbtpmensal);
                LinearLayout llselsem = cview.FindViewById<LinearLayout>(Resource.Id.llselsemana);
                CheckBox selseg = cview.FindViewById<CheckBox>(Resource.Id.selseg);
                CheckBox selter = cview.FindViewById<CheckBox>(Resource.Id.selter);
                CheckBox selqua = cview.FindViewById<CheckBox>(Resource.Id.selqua);
                CheckBox selqui = cview.FindViewById<CheckBox>(Resource.Id.selqui);
                CheckBox selsex = cview.FindViewById<CheckBox>(Resource.Id.selsex);
                CheckBox selsab = cview.FindViewById<CheckBox>(Resource.Id.selsab);
                LinearLayout llselmes = cview.FindViewById<LinearLayout>(Resource.Id.llseldia);
                EditText etdiames = cview.FindViewById<EditText>(Resource.Id.etdia);
                DatePicker dtinicio = cview.FindViewById<DatePicker>(Resource.Id.dtinicio);
                EditText ethistorico = cview.FindViewById<EditText>(Resource.Id.ethistorico);
                Button btbusca = cview.FindViewById<Button>(Resource.Id.bt1);
                Button btvoltar = cview.FindViewById<Button>(Resource.Id.bt2);

                // Finds the agent standard whose PadraoAgenteId matches the agency's. When none
                // matches, padagt is null and the fixed fallbacks below apply: 10 days of grace
                // and a parcel between 10 and 10000.
                PadraoAgenteWorkForce padagt = Contexto.Ctx.AuthResp.PadroesAgente.FirstOrDefault(x => (x.PadraoAgenteId == age.PadraoAgenteId));
                
                step = "b3";

                // Both day-selection panels start hidden. The RadioGroup handler reveals the right
                // one once a frequency is picked.
                llselmes.Visibility = ViewStates.Gone;
                llselsem.Visibility = ViewStates.Gone;

                tvsaldo.Text = det.VlSaldo.ToString("#,##0.00");
                tvsaldovinculado.Text = det.VlSaldoVinculado.ToString("#,##0.00");
                // The total is VlSaldo + VlSaldoVinculado, the same sum later sent as
                // VlSaldoHistorico and used as the ceiling for the negotiated amount. For example,
                // 150.00 + 50.00 shows 200.00.
                tvtotal.Text = (det.VlSaldo + det.VlSaldoVinculado).ToString("#,##0.00");
                etvlacordo.Text = "";
                etvlparcela.Text = "";
                rbsemanal.ClearCheck();
                selseg.Checked = false;
                selter.Checked = false;
                selqua.Checked = false;
                selqui.Checked = false;
                selsex.Checked = false;
                selsab.Checked = false;
                etdiames.Text = "";
                dtinicio.DateTime = DateTime.Now.Date.AddDays(1);
                // DatePicker limits are given in milliseconds since 1970-01-01, so each date is
                // converted by subtracting that epoch. The allowed range runs from tomorrow to
                // today plus QtMaximaCarencia, or plus 10 without a standard. For example, on the
                // 5th with a grace of 10 days, the picker allows the 6th through the 15th.
                dtinicio.MinDate =  (long) (DateTime.Now.Date.AddDays(1) -  new DateTime(1970, 1, 1)).TotalMilliseconds;
                dtinicio.MaxDate = (long) (DateTime.Now.Date.AddDays( (padagt == null ? 10 : padagt.QtMaximaCarencia)) -  new DateTime(1970, 1, 1)).TotalMilliseconds;
                ethistorico.Text = "";

                 step =  "b5"; 
                
                etvlacordo.SetFilters(new IInputFilter[] { new DecimalInputFilter(10,2) }); 
                etvlparcela.SetFilters(new IInputFilter[] { new DecimalInputFilter(10, 2) }); 
                // Weekly shows the weekday checkboxes. Quinzenal and mensal share the single
                // day-of-month field.
                rbsemanal.CheckedChange += (s,e) => {

                    llselsem.Visibility = Utils.ViewStateTrueVisibleFalseGone(rbtpsem.Checked);
                    llselmes.Visibility = Utils.ViewStateTrueVisibleFalseGone(rbtpqui.Checked || rbtpmes.Checked);

                };

                 step = "b6";
                // The submit handler fills the request, then applies each rule in turn and throws
                // on the first failure. The catch at the end shows that message, so nothing is
                // sent until every check passes.
                btbusca.Click += async (s,e) => {

                   try
                   {
                        act.HideKeyBoard(etvlparcela);
                        
                        CriarAcordoAgenciaReq p = new CriarAcordoAgenciaReq();

                        p.SupervisorId = Contexto.Ctx.AuthResp.ConfigsSupervisor.Supervisor.SupervisorId;
                        p.AgenciaId = age.AgenciaId;
                        
                        p.Inicio = dtinicio.DateTime.Date;
                        p.Frequencia = "";
                        p.VlNegociado = etvlacordo.Text.ToDecimal();
                        p.VlParcela = etvlparcela.Text.ToDecimal();
                        p.Historico = ethistorico.Text;
                        p.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                        p.Observacao = "";
                        p.VlSaldoHistorico = det.VlSaldoVinculado + det.VlSaldo;  
                        p.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora); 

                        // These amount checks run in this order. With saldo 150 and vinculado 50,
                        // a negotiated value of 40 fails the second check, 200 passes and 201
                        // fails the first. The parcel may not exceed the negotiated value.
                        if(p.VlNegociado > p.VlSaldoHistorico)
                             throw new Exception("Vl máximo a negociar permitido é " + p.VlSaldoHistorico.ToString());
                        if(p.VlNegociado <= det.VlSaldoVinculado)
                             throw new Exception("Vl a negociar deve ser superior ao Saldo Vínculado");
                        if(p.VlParcela > p.VlNegociado)
                             throw new Exception("Vl parcela máximo é " + p.VlNegociado.ToString());

                        // The checked days are appended in a fixed order, Monday to Saturday. For
                        // example, Monday and Thursday give "SEMANAL-SEG-QUI". With no day
                        // checked, the string stays empty and this throws before the prefix is
                        // added.
                        if(rbtpsem.Checked)
                        {
                            p.Frequencia = "";
                            if(selseg.Checked)
                                p.Frequencia += "-SEG";
                            if(selter.Checked)                            
                                p.Frequencia += "-TER";
                            if(selqua.Checked)                            
                                p.Frequencia += "-QUA";
                            if(selqui.Checked)                            
                                p.Frequencia += "-QUI";
                            if(selsex.Checked)                            
                                p.Frequencia += "-SEX";
                            if(selsab.Checked)                            
                                p.Frequencia += "-SAB";
                            if(p.Frequencia.Length == 0)
                                throw new Exception("Deve informar ao menos 1 dia para o débito semanal");
                            
                            p.Frequencia = "SEMANAL" + p.Frequencia;
                        }
                        // A monthly day must be between 1 and 30. For example, "5" becomes
                        // "MENSAL-5".
                        if(rbtpmes.Checked)
                        {
                            if (etdiames.Text.ToInt() < 1 || etdiames.Text.ToInt() > 30)
                                throw new Exception("O dia do débito mensal deve estar entre 1 e 30");
                            p.Frequencia = "MENSAL-" + etdiames.Text.ToInt().ToString();
                        } 

                        // A fortnightly day must be between 1 and 15. For example, "12" becomes
                        // "QUINZENAL-12".
                        if (rbtpqui.Checked)
                        {
                            if (etdiames.Text.ToInt() > 15 || etdiames.Text.ToInt() < 1)
                                throw new Exception("O dia do débito quinzenal deve estar entre 1 e 15");
                            p.Frequencia = "QUINZENAL-" + etdiames.Text.ToInt().ToString();
                        }

                        // With no radio button checked, Frequencia keeps the "" set at the start,
                        // so this length check catches a missing frequency.
                        if (p.Frequencia.Length < 2)
                            throw new Exception("Frequência dos débitos não informada");

                        // The parcel limits and maximum grace come from the agent standard. The
                        // grace check repeats the bound already set on the picker's MaxDate.
                        if (padagt != null)
                        {
                            if (p.VlParcela < padagt.VlMinimoAcordo)
                                throw new Exception("Vl mínimo parcela permitido é " + padagt.VlMinimoAcordo.ToString());
                            if (p.VlParcela > padagt.VlMaximoAcordo)
                                throw new Exception("Vl máximo parcela permitido é " + padagt.VlMaximoAcordo.ToString());
                            if (dtinicio.DateTime.Date > DateTime.Now.Date.AddDays(padagt.QtMaximaCarencia))
                                throw new Exception("Carência máxima permitida é " + padagt.QtMaximaCarencia.ToString() + " dias");
                        }
                        else
                        {
                            if (p.VlParcela < 10M)
                                throw new Exception("Vl mínimo parcela permitido é 10,00");
                            if (p.VlParcela > 10000M)
                                throw new Exception("Vl máximo parcela permitido é 10.000,00");
                            if (dtinicio.DateTime.Date > DateTime.Now.Date.AddDays(10))
                                throw new Exception("Carência máxima permitida é 10 dias");
                        }

                        if (p.Historico.Length < 10)
                            throw new Exception("Histórico mínimo permitido 10 caracteres");


                        // The post and the print run only inside the callback given to this
                        // confirmation dialog.
                        GDialog.ShowOptions(act, "Criar Acordo c/ Agência", "Enviar", "OK", async () =>
                        {
                             try
                             {
                               // Clearing the last-document type before the post means that if the
                               // post fails, SolicitarReimpressao refuses to reprint an earlier
                               // agreement.
                               Contexto.Ctx.SaveTpUltDoc(""); 
                               act.ShowProgressDialog("", true);

                               // The printer connection is tested before posting, so an
                               // unreachable printer stops the flow before the server records the
                               // agreement.
                               await GPrinter.Criar("").TesteConexaoz();

                               CriarAcordoAgenciaResp pr = await Contexto.Ctx.RestClient.Post<CriarAcordoAgenciaReq, CriarAcordoAgenciaResp>("/api/v1/root/AcordoAgencia", p, true);
                               
                               act.HideProgressDialog();

                               // Saves the type and the full response only after a successful
                               // post, which is the state SolicitarReimpressao later reads.
                               Contexto.Ctx.SaveTpUltDoc("AcordoAgencia");
                               Contexto.Ctx.ConfigApp.Save("ultimoacordoagenciaresp", pr.SerializeToString(Newtonsoft.Json.Formatting.None), true);
                               await act.ShowDetalhes(true);
                               GDialog.ShowOptions(act, "Acordo Registrado Com Sucesso" + Environment.NewLine + "Acordo:" + pr.AcordoAgenciaId.ToString(),
                               "Acordo C/Agencia", "OK", () => { }, "", null, "", null);
                               // ImprimirAcordoAgencia handles its own print errors, so gd.Dismiss
                               // still runs when printing fails.
                               await ImprimirAcordoAgencia(pr.AcordoAgenciaId, pr.Slip, false);

                               gd.Dismiss();
                             }
                             catch(Exception err)
                             {
                                 // The progress dialog is hidden here too, because the post or the
                                 // printer test may fail while it is showing.
                                 act.HideProgressDialog();
                                 GDialog.ShowErrorx(err);
                             }
                        }, "", null, "", null);
                   } 
                   catch(Exception ex)
                   {
                       act.HideProgressDialog();
                       GDialog.ShowErrorx(ex);
                   }
                 };

                 step = "b7";
                 btvoltar.Click += (s,e) => 
                 {
                     act.HideKeyBoard(etvlacordo);
                     gd.Dismiss();
                 };

                  // A negative VlSaldo blocks a new agreement, except on a station where
                  // Utils.ISDebugEstacao() is true.
                  if(det.VlSaldo < 0 && !Utils.ISDebugEstacao())
                  {
                    throw new Exception("Operadora deve ao agente-acordo não permitido");
                  }

                  step = "b8";
                  gd.SetContentView(cview);
                  gd.SetCanceledOnTouchOutside(true);
       
                  step = "b8";
                  // Hides the keyboard on every dismissal, including touching outside the dialog,
                  // which SetCanceledOnTouchOutside allows.
                  gd.DismissEvent += (s,e) => {
                  
                      act.HideKeyBoard(etvlacordo);
                        
                  };

                  gd.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90), -1);
                  act.ShowKeyBoard(etvlacordo);
                  step ="b9";
                  

                  step="b10";
             }
             catch(Exception e)
             {
              GDialog.ShowErrorx (act, e);
             }
         }  

         /// <summary>
         /// Reprints the stored agreement only after three checks pass in order: the last document
         /// type is "AcordoAgencia", a saved response exists, and the reprint time limit has not
         /// passed. The first check that fails throws, and the catch shows it.
         /// </summary>
         public static void SolicitarReimpressao(GActivity act)
         {
             try
             {

                   if(Contexto.Ctx.LoadTpUltDoc() != "AcordoAgencia")
                      throw new Exception("Último documento impresso não foi um Acordo.");
                   
                    string s = Contexto.Ctx.ConfigApp.Load("ultimoacordoagenciaresp", "", true);

                    if(s == "")
                        throw new Exception("Último Acordo Não Localizado");

                    // Compares the minutes since LoadHrUltDoc with ReimpresaoLimiteMinutos. For
                    // example, with a limit of 10, a document printed 12 minutes ago is refused.
                    if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos)
                       throw new Exception("Tempo para reimpressão excedido.");

                   CriarAcordoAgenciaResp ultreq = Utils.DeserializeFromString< CriarAcordoAgenciaResp>(s);

                   GDialog.ShowOptions ("Reimpressão do Último Acordo", "", "Reimprimir", async () => {

                       try
                       {
                                // Passes reimpressao true so the printer call knows this is a
                                // reprint.
                                await AcordoAgencia.ImprimirAcordoAgencia(ultreq.AcordoAgenciaId, ultreq.Slip, true);
                       }
                       catch(Exception e)
                       {
                                GDialog.ShowErrorx(e, "Erro Reimpressão de Acordo");
                       }

                   }, "Fechar", () =>
                   {

                   });
           }
           catch(Exception e)
           {
               GDialog.ShowErrorx(e, "Erro Reimpressão de Acordo");
           }
         }

        /// <summary>
        /// Logs the attempt and prints the slip script. On failure it logs the error and offers
        /// "Repetir", which calls this method again with reimpressao true, so each new failure
        /// opens another prompt. Exceptions are not rethrown, so callers carry on as if printing
        /// finished.
        /// </summary>
        public static async Task ImprimirAcordoAgencia(long id, Slip s, bool reimpressao)
        {    
            try
            {
                  Suprimento.EnviarLog(id, "Imprimindo Acordo");
                  await GPrinter.Criar("").Imprimir(s.Script, false, reimpressao); 
            }
            catch(Exception e)
            {
                     Suprimento.EnviarLog(id, "Erro Imprimindo Acordo: "  + e.Message);
                     GDialog.ShowOptions ("Erro Imprimindo", "PLAY bet", "Repetir", async() => {
                                    
                                    EnviarLog(id, "Repetir Impressão Acordo");                                   
                                    await ImprimirAcordoAgencia(id, s, true);

                      }, "Desistir", () => {

                           EnviarLog(id, "Desistiu de Reimpressão Acordo");
                   });

            }
        }

        /// <summary>
        /// Tags each log entry with the agreement id. For example, id 42 gives
        /// "#AcordoAgencia_42#".
        /// </summary>
        public static void EnviarLog(long acid,  string log)
        {
            Contexto.Ctx.Logger.Enviarx(log, "#AcordoAgencia_" + acid.ToString() + "#");
        }
    }
}
