/*
 * Lists the bets of a chosen period and shows one bet's details when its row is tapped. OnCreate
 * reads the agent or supervisor id from the extras, builds the period, type and status pickers,
 * and starts Montar without awaiting it. Montar builds the agency and agent pickers and only then
 * wires the query button, so Consultar never runs before those pickers exist. Consultar turns the
 * pickers into a server query, keeps the result in Apostas and fills the list from it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Views;
using Android.Widget;

using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Bets of a period, made by the agent in "agenteid" or, when that is 0, sold in the agencies
    /// of the supervisor in "supervisorid", narrowed by agency, agent, bet type and status. A tap
    /// on a row shows the bet's details.
    /// </summary>
    [Activity(Label = "Apostas", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = ConfigChanges.KeyboardHidden)]
    public class ConsultaApostasAct : GActivity
    {
        PeriodoPicker perpk;
        AgenciaPicker agpk;
        AgentePicker agtpk;
        TipoApostaPicker tppk;
        StatusApostaPickerx stpk;
        /// <summary>
        /// The same list object is given to the agent picker before Montar fills it from the agency
        /// details.
        /// </summary>
        List<AgenteWorkForceII> Agentes = new List<AgenteWorkForceII>();
        ListView lv;
        List<ApostaInfo> Apostas = new List<ApostaInfo>();
        int AgenteId;
        int SupervisorId;

        protected override void OnCreate(Bundle bundle)
        {
            // Marks how far OnCreate got; it goes into the error title, e.g. a failure after the
            // pickers are built reads "Loc:a02".
            string loc = "a";
            try
            {
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.consultaapostas);
                xabivback.Visibility = ViewStates.Visible;
                SetTitulo("Apostas");
                loc = "a01";
                Button btperiodo = FindViewById<Button>(Resource.Id.btperiodo);
                Button btcons = FindViewById<Button>(Resource.Id.btcons);
                Button btagencia = FindViewById<Button>(Resource.Id.btagencia);
                Button btagente = FindViewById<Button>(Resource.Id.btagente);
                Button bttipo = FindViewById<Button>(Resource.Id.bttipo);
                Button btstatus = FindViewById<Button>(Resource.Id.btstatus);
                lv = FindViewById<ListView>(Resource.Id.lv);

                AgenteId = this.GetObjeto<int>("agenteid", 0);
                SupervisorId = this.GetObjeto<int>("supervisorid", 0);
                // With neither id there is nothing to query; the catch shows the error and the
                // screen stays empty.
                if (AgenteId == 0 && SupervisorId == 0)
                    throw new Exception("Agente/Supervisor Não Informado");

                loc = "a02";
                // Both ends of the period start at today; the other two dates passed are seven
                // days ago and today.
                perpk = new PeriodoPicker(this, btperiodo, DateTime.Now.Date, DateTime.Now.Date, DateTime.Now.Date.AddDays(-7), DateTime.Now.Date, 7);
                tppk = TipoApostaPicker.CreateTipoApostaPickerMultiple(this, bttipo, true);
                stpk = StatusApostaPickerx.CreateStatusApostaPickerMultiplex(this, btstatus, true);

                // The supervisor is found as the agencies screen finds him.
                var sup = (Contexto.Ctx.HasSupervisor && Contexto.Ctx.AuthResp.ConfigsSupervisor.Supervisor.SupervisorId == SupervisorId)
                    ? Contexto.Ctx.AuthResp.ConfigsSupervisor.Supervisor : Contexto.Ctx.xSupervisoresGeral.FirstOrDefault(x => x.SupervisorId == SupervisorId);
                // Montar is async void and not awaited, so OnCreate ends before the agency and
                // agent pickers exist. sup may be null, and then Montar offers no agencies.
                Montar(btagencia, btagente, btcons, sup);

                lv.ItemClick += (s, e) =>
                {
                    // e.Position indexes Apostas, which is only replaced together with the
                    // adapter, so rows and bets stay aligned.
                    var a = Apostas[e.Position];
                    Utils.ShowPopup(this, "Aposta " + a.Localizador.ToString(), Aposta.GetListDetalhesx(a, new ConfigShowApostaq(true, true, false, true, true, false, true, true)));
                };
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(this, ex, "Erro Create Cons Apostas Loc:" + loc, "", false);
            }
        }

        /// <summary>
        /// The agency and agent pickers. The supervisor's agencies come from the imported list;
        /// when it holds none of them yet, they are imported first (for at most 10 s). The agents
        /// are those of the agencies, as each agency's detail lists them.
        /// </summary>
        async void Montar(Button btagencia, Button btagente, Button btcons, SupervisorBaseWorkForce sup)
        {
            try
            {
                if (sup != null && Contexto.Ctx.xAgenciasDoSupervisor(sup).Count == 0)
                {
                    var importou = new TaskCompletionSource<int>();
                    // The handler is subscribed before the import starts, so an AgenciasChanged
                    // raised during it still completes the wait.
                    Contexto.AgenciasChangedEventHandler h = (s, qt) => importou.TrySetResult(qt);
                    Contexto.Ctx.AgenciasChanged += h;
                    await Contexto.Ctx.LoadAgenciasApiz(false);
                    // Whichever comes first wins: the import event or 10 seconds; the handler is
                    // then removed.
                    await Task.WhenAny(importou.Task, Task.Delay(10000));
                    Contexto.Ctx.AgenciasChanged -= h;
                }
                // The list is read again after the wait and may still be empty if no import
                // arrived.
                var agencias = sup == null ? new List<AgenciaBaseWorkForceII>() : Contexto.Ctx.xAgenciasDoSupervisor(sup);
                agpk = AgenciaPicker.CreateAgenciaPickerMultiple(this, btagencia, true, agencias, 1);
                agtpk = AgentePicker.CreateAgentePickerSingle(this, btagente, false, Agentes);
                btcons.Click += async (s, e) => await Consultar();
                // One detail request per agency, in order; a failure stops the loop and shows an
                // error, but the pickers and the button already work.
                foreach (var ag in agencias)
                {
                    var det = await Contexto.Ctx.RestClient.Get<AgenciaDetalhe>("api/v1/root/Agencia/Detalhe/" + ag.AgenciaId.ToString() + "/" + Utils.GetNested("#"), true);
                    Agentes.AddRange(det.Agentes ?? new List<AgenteWorkForceII>());
                }
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(this, ex, "Erro Agências Cons Apostas", "", false);
            }
        }

        async Task Consultar()
        {
            try
            {
                QueryReq req = Utils.CriarQueryReq(perpk.GetBetween("Emissao"), "", "");
                // An agent's bets, or those sold in the supervisor's agencies chosen.
                if (AgenteId != 0)
                    req.AddWhere("AgenteId = " + AgenteId.ToString());
                else
                    req.AddWhere(agpk.GetIn(false, "AgenciaId", false));
                // No agent chosen is every agent.
                if (agtpk.Selecionados.Count > 0)
                    req.AddWhere(agtpk.GetIn(false, "AgenteId", false));
                req.AddWhere(tppk.GetIn(true, "TipoApostaId", false));
                req.AddWhere(stpk.GetIn(true, "Status", false));
                // Newest bets first.
                req.AddOrderDesc("Emissao");
                ShowProgressDialog("", true);
                // Result here is the QueryResp payload; a null response throws inside the try and
                // ends in the catch.
                Apostas = (await Contexto.Ctx.RestClient.Post<QueryReq, QueryResp<List<ApostaInfo>>>("api/v1/root/aposta/info/list", req, true)).Result;
                HideProgressDialog();
                // An empty result is sent to the catch, which clears the list and shows the
                // message.
                if (Apostas.Count == 0)
                    throw new Exception("Nenhuma Aposta Localizada");
                // Each row joins emission day, month and time, the product abbreviation, the
                // locator, the gross amount padded by Left to 10, and the visible status.
                lv.Adapter = new ArrayAdapter<string>(this, Resource.Layout.adp_text_view, Apostas.Select(x =>
                    x.Emissao.ToString("dd/MM HH:mm") + " " + x.TipoApostaSigla + " " + x.Localizador.ToString() + " " + x.VlApostaBruta.ToString("#,##0.00").Left(10, " ") + " " + StatusVisivel(x)).ToArray());
            }
            catch (Exception ex)
            {
                HideProgressDialog();
                // The list is emptied so no rows from an earlier query remain to be tapped.
                lv.Adapter = new ArrayAdapter<string>(this, Resource.Layout.adp_text_view, new string[0]);
                GDialog.ShowErrorx(this, ex, "Consulta de Apostas", "", false);
            }
        }

        /// <summary>
        /// A prize shows as such only for the products whose prize status the user may see
        /// (Contexto.StatusApostasPremiadasLiberados); otherwise the bet reads as settled.
        /// </summary>
        static string StatusVisivel(ApostaInfo a)
        {
            // E.g. a Premiada bet whose product id is not in the list shows "Apurada"; any other
            // status shows its own enum name.
            if (a.Status == BelroVan.Pcl.Dto.Aposta.ENStatus.Premiada && !Contexto.Ctx.StatusApostasPremiadasLiberados.Contains(a.TipoApostaId))
                return BelroVan.Pcl.Dto.Aposta.ENStatus.Apurada.ToString();
            return a.Status.ToString();
        }
    }
}
