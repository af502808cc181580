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
    /// Bets of a period, made by the agent in "agenteid" or, when that is 0, by the supervisor in
    /// "supervisorid". A tap on a row shows the bet's details.
    /// </summary>
    [Activity(Label = "Apostas", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = ConfigChanges.KeyboardHidden)]
    public class ConsultaApostasAct : GActivity
    {
        PeriodoPicker perpk;
        ListView lv;
        List<ApostaInfo> Apostas = new List<ApostaInfo>();
        int AgenteId;
        int SupervisorId;

        protected override void OnCreate(Bundle bundle)
        {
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
                lv = FindViewById<ListView>(Resource.Id.lv);

                AgenteId = this.GetObjeto<int>("agenteid", 0);
                SupervisorId = this.GetObjeto<int>("supervisorid", 0);
                if (AgenteId == 0 && SupervisorId == 0)
                    throw new Exception("Agente/Supervisor Não Informado");

                loc = "a02";
                perpk = new PeriodoPicker(this, btperiodo, DateTime.Now.Date, DateTime.Now.Date, DateTime.Now.Date.AddDays(-7), DateTime.Now.Date, 7);

                btcons.Click += async (s, e) => await Consultar();

                lv.ItemClick += (s, e) =>
                {
                    var a = Apostas[e.Position];
                    Utils.ShowPopup(this, "Aposta " + a.Localizador.ToString(), Aposta.GetListDetalhesx(a, new ConfigShowApostaq(true, true, false, true, true, false, true, true)));
                };
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(this, ex, "Erro Create Cons Apostas Loc:" + loc, "", false);
            }
        }

        async Task Consultar()
        {
            try
            {
                QueryReq req = Utils.CriarQueryReq(perpk.GetBetween("Emissao"), "", "");
                // A supervisor's own bets are the ones his user created.
                if (AgenteId != 0)
                    req.AddWhere("AgenteId = " + AgenteId.ToString());
                else
                    req.AddWhere("UsuarioIdCriacao = " + SupervisorId.ToString());
                req.AddOrderDesc("Emissao");
                ShowProgressDialog("", true);
                Apostas = (await Contexto.Ctx.RestClient.Post<QueryReq, QueryResp<List<ApostaInfo>>>("api/v1/root/aposta/info/list", req, true)).Result;
                HideProgressDialog();
                if (Apostas.Count == 0)
                    throw new Exception("Nenhuma Aposta Localizada");
                lv.Adapter = new ArrayAdapter<string>(this, Resource.Layout.adp_text_view, Apostas.Select(x =>
                    x.Emissao.ToString("dd/MM HH:mm") + " " + x.TipoApostaSigla + " " + x.Localizador.ToString() + " " + x.VlApostaBruta.ToString("#,##0.00").Left(10, " ") + " " + StatusVisivel(x)).ToArray());
            }
            catch (Exception ex)
            {
                HideProgressDialog();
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
            if (a.Status == BelroVan.Pcl.Dto.Aposta.ENStatus.Premiada && !Contexto.Ctx.StatusApostasPremiadasLiberados.Contains(a.TipoApostaId))
                return BelroVan.Pcl.Dto.Aposta.ENStatus.Apurada.ToString();
            return a.Status.ToString();
        }
    }
}
