/*
 * Shows a server-fetched accounts statement as text lines in a dialog with print buttons, runs the
 * Apanha dialog where the user toggles pending items and posts the chosen ones, and reprints the
 * last Apanha slip. Each flow fetches a DTO through Contexto.Ctx.RestClient, then formats it or
 * binds it to views. Apanha stores the returned ObservacaoApanha under "ultimaapanharesp" and
 * marks the last document type as "apanha". SolicitarReimpressao checks both before it calls
 * ImprimirApanha, so Apanha must have succeeded at least once for a reprint to work.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;

using BelroVan.Pcl.Dto;
using System.Net.Http;

namespace com.obvovio.droid.agent
{
  public class PrestacaoContas
  {
    public PrestacaoContas()
    {

    }

    /// <summary>
    /// Being async void, callers cannot await it. The dialog opens only after the fetch either
    /// succeeds or fails.
    /// </summary>
    public static async void ShowConsulta(GActivity act, long pcid)
    {
      GDialog dG = new GDialog(act);
      var view0 = act.LayoutInflater.Inflate(Resource.Layout.act_dialog_consulta_prestacao_contas, null);
      var TVTitulo = view0.FindViewById<TextView>(Resource.Id.TVTitulo);
      ListView LVLista = (ListView)view0.FindViewById(Resource.Id.LVLista);
      // The list stays hidden if the fetch fails, so the dialog then opens with only its buttons.
      LVLista.Visibility = ViewStates.Gone;
      Button BGerencialCopy = view0.FindViewById<Button>(Resource.Id.BGerencialCopy);
      Button BFechar2 = view0.FindViewById<Button>(Resource.Id.BFechar2);
      Button BImprimir = view0.FindViewById<Button>(Resource.Id.BImprimir);

      BFechar2.Click += (s, e) =>
      {
        dG.Dismiss();
      };
      // Both print handlers use pcid directly, so printing works even when the statement fetch
      // failed. They differ only in the third argument.
      BImprimir.Click += async (s, e) =>
      {
          await CriarPrestacaoContasAct.ImprimirPrestacaoContas(pcid, false, false);
      };
      BGerencialCopy.Click += async (s, e) =>
      {
          await CriarPrestacaoContasAct.ImprimirPrestacaoContas(pcid, false, true);
      };


      try
      {
        act.ShowProgressDialog("", true);
        // The URL is the statement id followed by the Utils.GetNested result for the
        // "#resumos##detalhes#" string.
        BelroVan.Pcl.Dto.PrestacaoContas pc = await Contexto.Ctx.RestClient.Get<BelroVan.Pcl.Dto.PrestacaoContas>("api/v1/root/PrestacaoContas/" + pcid.ToString() + "/" + Utils.GetNested("#resumos##detalhes#")
          , true, null);

        act.HideProgressDialog();

        LVLista.Visibility = ViewStates.Visible;
        LVLista.Adapter = new ArrayAdapter<string>(act, Resource.Layout.adp_text_view, GetListDetalhes(pc).ToArray());

      }
      catch (Exception e)
      {
        act.HideProgressDialog();
        GDialog.ShowErrorx(act, e, "", "", false);
      }

      // The content is set after the await, once the list is filled or left hidden.
      dG.SetContentView(view0);

      dG.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90), Utils.PxHeightTela(80));
    }

    /// <summary>
    /// Builds the display lines in a fixed order: a header with the totals, the observation when it
    /// is not empty, the RESUMO rows, then the DETALHES rows. Amounts use "#,##0.00" and are passed
    /// to Left with widths 12 or 11.
    /// </summary>
    public static List<string> GetListDetalhes(BelroVan.Pcl.Dto.PrestacaoContas pc)
    {
      List<string> l = new List<string>();

      l.Add("PRESTACAO DE CONTAS: " + pc.PrestacaoContasId.ToString());
      l.Add("DATA.......: " + pc.Emissao.ToString("dd/MM/yy HH:mm"));
      l.Add("Sup Id.....: " + pc.SupervisorId.ToString() + " " + pc.SupervisorNome);
      l.Add("Apanha.....: "+(pc.StatusApanha == BelroVan.Pcl.Dto.PrestacaoContas.ENStatusApanha.Coletada ? "COLETOU OS TICKETS" : "NAO COLETOU OS TICKETS"));
      l.Add("Sld Inicial: " + pc.VlSaldoInicial.ToString("#,##0.00").Left(12, " ") + " " + pc.DevedorInicial);
      l.Add("Creditos...: " + pc.VlCredito.ToString("#,##0.00").Left(12, " "));
      l.Add("Debitos....: " + pc.VlDebito.ToString("#,##0.00").Left(12, " "));
      l.Add("Sld Final..: " + pc.VlSaldoFinal.ToString("#,##0.00").Left(12, " ") + " " + pc.DevedorFinal);
      if (pc.Observacao != "")
      {
        l.Add(pc.Observacao);
      }
      l.Add("RESUMO");
      l.Add("------------------------------------------------");
      // Summary rows whose Valor is 0 are skipped. A row with Historico "X", 3 executed and 5
      // details gets the label "X (3/5)", which is fit to 33 with '.' before the colon and the
      // amount.
      foreach (BelroVan.Pcl.Dto.PrestacaoContasResumo r in pc.Resumos.Where(x => x.Valor != 0).ToList())
      {
        string total = r.Historico + " (" + r.QuantidadeExecutada.ToString() + "/" + r.QuantidadeDetalhes.ToString() + ")";
        l.Add(total.Right(33, ".") + ":" + r.Valor.ToString("#,##0.00").Left(12, " "));
      }

      int i = 0;
      l.Add("DETALHES");
      l.Add("------------------------------------------------");
      foreach (var d in pc.Detalhes)
      {
        BelroVan.Pcl.Dto.EventoTesouraria.ENTipo ztipo = (BelroVan.Pcl.Dto.EventoTesouraria.ENTipo)d.EventoTesourariaId;
        // The matching summary supplies the short history text. Only rows that have a Documento
        // read it.
        PrestacaoContasResumo resumo = pc.Resumos.FirstOrDefault(x => x.EventoTesourariaId == d.EventoTesourariaId);
        // "N" is added at the end of the row for details that were not executed.
        string psts = d.Executado ? "" : "N";
        bool deltadocumento = false;
        // A row with no document shows the date, the detail's own Historico and the value.
        if (d.Documento == "")
        {
          l.Add(d.Data.ToString("dd/MM") + " " + d.Historico.Right(28, " ") + " " + d.Valor.ToString("#,##0.00").Left(11, " ") + " " + psts);
        }
        else
        {
          // A detail continues a group only when its Documento and calendar day match the entry
          // just before it. For example, two adjacent entries with document "123" on 05/03 print
          // the date and document once, and the second line is indented by 25 spaces. Matching
          // entries that are not adjacent start new groups.
          deltadocumento = (i != 0 && d.Documento == pc.Detalhes[i - 1].Documento && d.Data.Date == pc.Detalhes[i - 1].Data.Date);
          if (deltadocumento)
          {
            l.Add(" ".Right(25, " ") + resumo.Historico.Capitalize().Right(9, " ") + " " + d.Valor.ToString("#,##0.00").Left(11, " ") + " " + psts);
          }
          else
          {
            l.Add(d.Data.ToString("dd/MM") + " " + d.Documento.Right(18, " ") + " " + resumo.Historico.Capitalize().Right(9, " ") + " " + d.Valor.ToString("#,##0.00").Left(11, " ") + " " + psts);
          }
        }
        // An extra line follows when there is an observation or the detail was not executed. In
        // the second case it is prefixed with "**NAO EXECUTADO".
        if (d.Observacao != "" || !d.Executado)
        {
          l.Add((d.Executado ? "" : "**NAO EXECUTADO") + d.Observacao);
        }
        // i must advance for every detail, including those with no document, so that i - 1 always
        // points at the previous entry.
        i++;
      }
      l.Add("------------------------------------------------");
      return l;
    }

    public static void EnviarLog(long voucid, string log)
    {
      // The log is tagged with the given id inside "#P_Contas_…#".
      Contexto.Ctx.Logger.Enviarx(log, "#P_Contas_" + voucid.ToString() + "#");
    }


    /// <summary>
    /// Fetches the agency detail with its pending Apanha items and caches it. It then opens a
    /// dialog where tapping an item toggles its selection and the executed count and value update,
    /// and Confirmar posts the selected items. Any failure before the dialog opens ends in the
    /// outer catch.
    /// </summary>
    public static async Task Apanha(PainelAgenciaAct act, BelroVan.Pcl.Dto.AgenciaBaseWorkForceII age)
    {
      try
      {
        act.ShowProgressDialog("", true);
        BelroVan.Pcl.Dto.AgenciaDetalhe det = await Contexto.Ctx.RestClient.Get<BelroVan.Pcl.Dto.AgenciaDetalhe>("api/v1/root/Agencia/Detalhe/" + age.AgenciaId.ToString() + "/" + Utils.GetNested("#pcontas#endereco#acordos#materiais#apanhas#"), true, null);
        // The cache key is "agencia_" plus the agency id, so a later call replaces the entry for
        // the same agency.
        Contexto.Ctx.Cache.Add("agencia_" + age.AgenciaId.ToString(), det);
        act.HideProgressDialog();

        var view0 = act.LayoutInflater.Inflate(Resource.Layout.act_dialog_apanha, null);
        GDialog ad = new GDialog(act);

        TextView tvqt = (TextView)view0.FindViewById(Resource.Id.TVQtAbertas);
        TextView tvvl = (TextView)view0.FindViewById(Resource.Id.TVValor);
        TextView tvqtexec = (TextView)view0.FindViewById(Resource.Id.TVQtExec);
        TextView tvvlexec = (TextView)view0.FindViewById(Resource.Id.TVValorExec);
        ListView lv = (ListView)view0.FindViewById(Resource.Id.LVLista);
        Button btconfirmar = view0.FindViewById<Button>(Resource.Id.BConfirmar);
        Button btcancelar = view0.FindViewById<Button>(Resource.Id.BCancelar);

        tvqt.Text = det.ApanhasPendentes.Count().ToString("000");
        // Totals add absolute values. For example, items of -10 and 5 show 15.00.
        tvvl.Text = det.ApanhasPendentes.Sum(e => Math.Abs(e.Valor)).ToString("#,##0.00");

        tvqtexec.Text = 0.ToString("000");
        tvvlexec.Text = 0.ToString("#,##0.00");

        // Confirmar stays hidden until at least one item is selected. The item click handler keeps
        // that in step.
        btconfirmar.Visibility = ViewStates.Gone;

        ApanhaAdp adp;
        adp = new ApanhaAdp(act, det.ApanhasPendentes);
        lv.Adapter = adp;
        lv.ItemClick += (s, e) =>
         {
           // e.Position indexes ApanhasPendentes directly, which relies on the adapter showing
           // that list in the same order.
           BelroVan.Pcl.Dto.PrestacaoContasDetalheApanhaInfo apanhainfo = det.ApanhasPendentes[e.Position];
           // UsuarioIdApanha serves as the in-memory selection flag: 0 means not selected, and a
           // tap flips it between 0 and 1. Counts, totals and the request all read the rows with a
           // value greater than 0.
           apanhainfo.UsuarioIdApanha = (apanhainfo.UsuarioIdApanha == 0 ? 1 : 0);
           adp.NotifyDataSetChanged();  
           tvqtexec.Text = det.ApanhasPendentes.Where(d => d.UsuarioIdApanha > 0).Count().ToString("000");
           tvvlexec.Text = det.ApanhasPendentes.Where(f => f.UsuarioIdApanha > 0).Sum(g => Math.Abs(g.Valor)).ToString("#,##0.00");
           btconfirmar.Visibility = (det.ApanhasPendentes.Where(h => h.UsuarioIdApanha > 0).Count() > 0 ? ViewStates.Visible : ViewStates.Gone);
         };
        btconfirmar.Click += async (s, e) =>
        {

          try
          {
            act.ShowProgressDialog("", true);

            // Only the selected items are sent, each with its PrestacaoContasId, Sequencia and
            // Valor, together with the printer model and the logged-in user.
            ApanhaPrestacaoContasReq req = new ApanhaPrestacaoContasReq
            {
              AgenciaId = age.AgenciaId,
              Detalhes = det.ApanhasPendentes
                .Where(b => b.UsuarioIdApanha > 0)
                .Select(c => new BelroVan.Pcl.Dto.ApanhaPrestacaoContasDetalheReq { PrestacaoContasId = c.PrestacaoContasId, Sequencia = c.Sequencia, Valor = c.Valor }).ToList(),

              ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora),
              UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId,
            };

            ApanhaPrestacaoContasResp resp = await Contexto.Ctx.RestClient.Post<ApanhaPrestacaoContasReq, ApanhaPrestacaoContasResp>("api/v1/root/prestacaocontas/apanha", req, true, null, RestClient.ENCompress.Default);
            act.HideProgressDialog();
            // These two saves are what SolicitarReimpressao checks later. They happen before
            // printing, so a reprint is possible even if this print fails.
            Contexto.Ctx.ConfigApp.Save("ultimaapanharesp", resp.ObservacaoApanha, true);
            Contexto.Ctx.SaveTpUltDoc("apanha");
            // ImprimirApanha catches its own errors, so a print failure shows its own error and
            // the confirmation dialog below still appears.
            await act.ShowDetalhes(true);
            await PrestacaoContas.ImprimirApanha(resp.ObservacaoApanha);
            // The Apanha dialog closes only when OK is pressed on the result message.
            GDialog.ShowOptions("Apanha:" + resp.ObservacaoApanha, "Apanha", "OK", () => { ad.Dismiss(); }, "", null, "", null, 0, 0, false);
          }
          catch (Exception ex)
          {
            act.HideProgressDialog();
            GDialog.ShowErrorx(act, ex, "Falha Enviando a Apanha", "", false);
          }
        };

        btcancelar.Click += (s, e) =>
        {
          ad.Dismiss();
        };


        ad.SetContentView(view0);

        ad.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90), Utils.PxHeightTela(80));
      }
      catch (Exception e)
      {
        act.HideProgressDialog();
        GDialog.ShowErrorx(act, e, "", "", false);
      }

    }

    /// <summary>
    /// Each precondition failure throws into the local catch, which reports it as a reprint error.
    /// </summary>
    public static void SolicitarReimpressao()
    {
      try
      {
        if (Contexto.Ctx.LoadTpUltDoc() != "apanha")
        {
          throw new Exception("Último documento impresso não foi um Apanha.");
        }
        string id = Contexto.Ctx.ConfigApp.Load("ultimaapanharesp", "", true);
        if (id == "")
        {
          throw new Exception("última Apanha Não Localizada");
        }

        // The saved id is captured by the Reimprimir callback, so every press prints the same
        // slip.
        GDialog.ShowOptions("Reimpressão da Última Apanha", "", "Reimprimir", async () => { await ImprimirApanha(id); }, "Fechar", () => { }, "", null);
      }
      catch (Exception e)
      {
        GDialog.ShowErrorx(e, "Erro Reimpressão de Apanha", "", false);
      }
    }

    /// <summary>
    /// Asks the server for the slip script for the given id and prints it. Errors are shown here
    /// and not rethrown.
    /// </summary>
    public static async Task ImprimirApanha(string id)
    {
      try
      {
        Utils.ShowProgressDialog("", true);
        // The printer model is converted to a number and written with two digits, so model 3
        // becomes "03" in the path.
        Slip sli = await Contexto.Ctx.RestClient.Get<Slip>("api/v1/root/PrestacaoContas/apanha/slip/" + id + "/" + Convert.ToInt16(GPrinter.LoadModelo(Contexto.Ctx.Impressora)).ToString("00"), true, null);
        Utils.HideProgressDialog();
        await GPrinter.Criar("").Imprimir(sli.Script, true, false);

      }
      catch (Exception e)
      {
        Utils.HideProgressDialog();
        GDialog.ShowErrorx(e, "", "", false);
      }
    }


  }
}
