/*
 * Shows the results of one bet type ("Show de Centena") for a chosen period, either as an
 * on-screen list or as a printed slip. OnCreate wires a period picker and a multi-select draw
 * picker, then loads results through LoadResultados, which fills a static cache and repopulates
 * the draw picker from it. The two buttons call Executar, which keeps the cached results whose
 * draw is selected and sends them to ExecutarTela or ExecutarImpressora. The screen switches
 * between the filter header and the result list, and back navigation returns to the header before
 * it leaves the activity.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Net;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using Java.Lang;
using BelroVan.Pcl.Dto;
using RestClient = com.obvovio.droid.agent.RestClient;

namespace com.obvovio.droid.agent {
  [Activity(Label = "Show de Centena", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = Android.Content.PM.ConfigChanges.Orientation)]
  public class ConsultaResultadosRifaCentenaAct : GActivity {

    /// <summary>
    /// Static cache shared by every instance of this activity. It holds only the filtered results,
    /// together with the time and period they were loaded for, which LoadResultados compares to
    /// decide whether to query again.
    /// </summary>
    private static List<ExtracaoResultadoInfo> LastResultados=null;
    private static DateTime LastLoad= new DateTime(2000,1,1);
    private static DateTime LastInicial = new DateTime(2000, 1, 1);
    private static DateTime LastFinal = new DateTime(2000, 1, 1);

    LinearLayout llheader;

    PeriodoPicker perpk;
    ExtracaoPicker extpkx;
    ListView lv;
    protected override async void OnCreate(Bundle bundle) {
      // Records how far creation got, so the error toast and dialog report the stage where an
      // exception happened.
      string loc = "a";
      try {
        loc = "a01";
        base.OnCreate(bundle);
        SetContentView(Resource.Layout.consultaresultadosrifacentena);
        xabivback.Visibility = ViewStates.Visible;
        SetTitulo(TipoAposta.ENTipo.RC.GetLabel());

        loc = "a02";

        loc = "a03";
        llheader = FindViewById<LinearLayout>(Resource.Id.llheader);
        var btnprd = FindViewById<Button>(Resource.Id.per_btn);
        var btnx = FindViewById<Button>(Resource.Id.x_btn);
        var btnexe = FindViewById<Button>(Resource.Id.exe_btn);
        var btnprn = FindViewById<Button>(Resource.Id.prn_btn);

        lv = FindViewById<ListView> (Resource.Id.listView1);

        loc = "a04";
        // A change of period calls LoadResultados with force on, so it always queries the server
        // instead of using the cache.
        perpk = new PeriodoPicker(this, btnprd,
              DateTime.Now.Date.AddDays(-1), DateTime.Now.Date, DateTime.Now.Date.AddDays(-7), DateTime.Now.Date, 10, "Período", async () => await LoadResultados(true));

        extpkx = ExtracaoPicker.CreateExtracaoPickerMultiple(this, btnx, false, 1, -1, TipoAposta.ENTipo.RC.GetIcon());

        btnexe.Click += async (s, e) => await Executar(true);
        btnprn.Click += async (s, e) => await Executar(false);

        loc = "a05";
        // Not forced, so reopening the screen within the hour for the same period reuses the
        // static cache and only refills the draw picker.
        await LoadResultados(false);

        loc = "a99";
      } catch (System.Exception ex) {
        GToast.Show("Erro Create na:" + ex.Message + " Loc:" + loc, false);
        GDialog.ShowErrorx(this, ex, "Erro Create Cons Res  Loc:" + loc, "");
      }


    }


    private async Task LoadResultados(bool forcado) {
      // The cache is static, so it outlives this activity. Without forcing, a reload only happens
      // after more than one hour, when nothing was loaded yet or when the picker's period differs
      // from the cached one.
      if (forcado || DateTime.Now.Subtract(LastLoad).TotalHours >1 || LastResultados == null || LastInicial != perpk.DataInicial || LastFinal != perpk.DataFinal) {
        try {
          // The query filters the Data field by the picker's period and is further restricted by
          // the context's PracaExtracaoId condition.
          var q = Utils.CriarQueryReq(perpk.GetBetween("Data", true), "", "");
          q.AddWhere(Contexto.Ctx.PracaExtracaoIdIn("PracaExtracaoId"));

          ShowProgressDialog("");
          var x = await Contexto.Ctx.RestClient.Post<QueryReq, QueryResp<List<ExtracaoResultadoInfo>>>("api/v1/root/extracao/resultado/info/list2", q);
          // Keeps only JB draws whose lowercased Tag contains the marker, so the lowercasing also
          // accepts the marker written in upper case.
          LastResultados = x.Result.Where(r => r.Tipo == Extracao.ENTipo.JB && r.Tag.ToLower().Contains("#rfce#")).ToList();

          LastLoad = DateTime.Now;
          LastInicial = perpk.DataInicial;
          LastFinal = perpk.DataFinal;

          // The check uses the unfiltered server list, so no toast appears when the server
          // returned draws but none passed the filter.
          if (x.Result.Count == 0)
            GToast.Show("Nenhuma Extracao Localizada", true);
          HideProgressDialog();
          LoadExtracoes();

        } catch (System.Exception ex) {
          HideProgressDialog();
          GDialog.ShowErrorx(ex);
        }
      } else {
        LoadExtracoes();
      }

    }

    /// <summary>
    /// Copies id, name and date of each cached result into the draw picker's item list. When
    /// nothing is cached, the picker keeps its current items.
    /// </summary>
    private void LoadExtracoes() {
      if (LastResultados != null) {
        var tmp = new List<ExtracaoInfo>();
        foreach (var x in LastResultados) {
          var y = new ExtracaoInfo();
          y.ExtracaoId = x.ExtracaoId;
          y.Nome = x.Nome;
          y.Data = x.Data;
          tmp.Add(y);
        }
        extpkx.SetItens(tmp);

      }
    }

    /// <summary>
    /// The results are collected before the selection is validated. If ValidarSelecao throws,
    /// neither output runs and the error is shown instead.
    /// </summary>
    private async Task Executar(bool tela) {
      var rr = new List<ExtracaoResultadoInfo>();
      if (LastResultados != null) {
        foreach (ExtracaoResultadoInfo r in LastResultados) {
          // Matching is by ExtracaoId only, so every cached result that shares a selected id is
          // included.
          if (extpkx.Selecionadas.FirstOrDefault(x => x.ExtracaoId == r.ExtracaoId) != null)
            rr.Add(r);
        }
      }

      try {
        extpkx.ValidarSelecao();

        if (tela) {
          ExecutarTela(rr);
        } else {
          await ExecutarImpressora(rr);
        }

      } catch (System.Exception ex) {
        HideProgressDialog();
        GDialog.ShowErrorx(ex);

      }


    }

    /// <summary>
    /// Prints in one of two slip layouts. Both write a banner, each draw's name and date, and one
    /// line per result. Any other layout value prints nothing.
    /// </summary>
    private async Task ExecutarImpressora(List<ExtracaoResultadoInfo> rr) {
      GSlip slip = GSlip.Criar(Contexto.Ctx.Impressora);

      switch (slip.Layout) {

        case GSlip.ENLayout.Largo:
          bool first1 = true; ;
          string prevtipo1 = "";
          // All cached results are JB, so the type banner is printed once. The sort by Tipo then
          // by Data effectively orders by date.
          foreach (var r in rr.OrderBy(x => x.Tipo).ThenBy(x => x.Data).ToList()) {
            if (prevtipo1 != r.Tipo.ToString()) {
              prevtipo1 = r.Tipo.ToString();
              slip.Add(slip.FONT_2() + "================================================");
              slip.Add(slip.FONT_3() + slip.NEGRITOON() + TipoAposta.ENTipo.RC.GetLabel().Center(22));
              slip.Add(slip.FONT_2() + "================================================");
            }

            // A blank line goes between draws but not before the first one.
            if (first1) {
              first1 = false;
            } else {
              slip.AddLF(1);
            }

            slip.Add(slip.FONT_3() + r.Nome);
            slip.Add(slip.FONT_3() + r.Data.ToString("dd/MM/yy HH:mm"));

            foreach (var p in r.Resultados) {
              // Takes characters 0–2 and 5–7 of each result string, so "12345678" prints as "123
              // 678". Each string needs at least 8 characters, or Substring throws.
              slip.Add(slip.FONT_3() + p.Substring(0, 3) + " " + p.Substring(5, 3), 22);
            }
          }

          slip.Add(slip.FONT_2() + "================================================");
          slip.AddLF(3);


          await GPrinter.Criar("").Imprimir(slip, true);

          break;

        case GSlip.ENLayout.Estreito:

          bool first = true;
          string prevtipo = "";
          foreach (var r in rr.OrderBy(x=> x.Tipo).ThenBy(x=> x.Data).ToList()) {
            if (prevtipo != r.Tipo.ToString()) {
              prevtipo = r.Tipo.ToString();
              slip.Add(slip.FONT_2() + "================================");
              slip.Add(slip.FONT_3() + slip.NEGRITOON() + TipoAposta.ENTipo.RC.GetLabel().Center(16));
              slip.Add(slip.FONT_2() + "================================");
            }

            if (first) {
              first = false;
            } else {
              slip.AddLF(1);
            }

            slip.Add(slip.FONT_3()+ r.Nome);
            slip.Add(slip.FONT_3() + r.Data.ToString("dd/MM/yy HH:mm"));

            foreach (var p in r.Resultados) {
              // Pads the text with spaces and cuts it to 11 characters, so "123 678" becomes "123
              // 678" followed by four spaces on the narrow slip.
              var x = p.Substring(0, 3) + " " + p.Substring(5, 3) + "                ";
              slip.Add(slip.FONT_3()+ x.Substring(0 ,11),16);
            }
          }

          slip.Add(slip.FONT_2() + "================================");
          slip.AddLF(3);


          await GPrinter.Criar("").Imprimir(slip, true);
          break;
      }
    }

    /// <summary>
    /// Hides the header before it shows the sorted results in the list view. It uses the same order
    /// as the printed slip.
    /// </summary>
    private void ExecutarTela(List<ExtracaoResultadoInfo> rr) {
      try {

        ShowHeader(false);

        var adpz = new ConsultaResultadosRifaCentenaAdpz(this, rr.OrderBy(x => x.Tipo).ThenBy(x => x.Data).ToList());
        lv.Adapter = adpz;


      } catch (System.Exception ex) {
        GDialog.ShowErrorx(ex);

      }

    }



    /// <summary>
    /// When the results list is showing, Back returns to the filter header. Only when the header is
    /// already visible does it leave the activity.
    /// </summary>
    public override void OnBackPressed() {
      if (llheader.Visibility == ViewStates.Visible) {
        base.OnBackPressed();
      } else {

        ShowHeader(true);
      }
    }

    private void ShowHeader(bool show ) {
      llheader.Visibility = Utils.ViewStateTrueVisibleFalseGone(show);
      // The list's visibility is derived from the header's new visibility rather than from the
      // argument.
      lv.Visibility = Utils.ViewStateVisibleGoneGoneVisible(llheader.Visibility);
    }


  }

  /// <summary>
  /// List adapter that shows one row per result. Each row holds the draw's date and time followed
  /// by its results, one per line.
  /// </summary>
  public class ConsultaResultadosRifaCentenaAdpz : BaseAdapter<ExtracaoResultadoInfo> {
    ConsultaResultadosRifaCentenaAct Act;
    List<ExtracaoResultadoInfo> itens;

    public ConsultaResultadosRifaCentenaAdpz(ConsultaResultadosRifaCentenaAct act, List<ExtracaoResultadoInfo> itens) {
      this.Act = act;
      this.itens = itens;
    }


    public override int Count {
      get { return itens.Count(); }
    }

    public override ExtracaoResultadoInfo this[int position] {
      get { return itens[position]; }
    }

    /// <summary>
    /// Row ids are just positions. The adapter keeps no stable ids.
    /// </summary>
    public override long GetItemId(int position) {
      return position;

    }


    public override View GetView(int position, View cview, ViewGroup parent) {
      try {
        // A new row view is inflated only when no recycled view is supplied. A recycled view
        // brings its holder back through Tag.
        bool bnew = (cview == null);
        ExtracaoResultadoInfo item = this[position];

        GViewHolder holder;
        if (bnew) {
          holder = new GViewHolder();
          cview = Act.LayoutInflater.Inflate(Resource.Layout.consultaresultadosrifacentenaitem, null);
          holder.tvtipo = cview.FindViewById<TextView>(Resource.Id.tv_tipo);
          holder.tvextracao = cview.FindViewById<TextView>(Resource.Id.tv_extracao);

        } else {
          holder = (GViewHolder)cview.Tag;
        }

        holder.item = item;
        cview.Tag = holder;
        // The type text view is hidden on every row, whether new or recycled.
        holder.tvtipo.Visibility = ViewStates.Invisible;

        var x = "";

        foreach (var a in item.Resultados) {
          // Uses the same 0–2 and 5–7 character slicing as the printed slip, with each result on
          // its own line.
          x = x + a.Substring(0, 3) + " " + a.Substring(5, 3) + System.Environment.NewLine;

        }

        try {
          holder.tvextracao.Text = item.Data.ToString("dd/MM HH:mm") + System.Environment.NewLine + x;

        } catch (System.Exception ex) {
          // If formatting fails, the row shows the draw id and the error message so that it is
          // never left with stale text from a recycled view.
          holder.tvextracao.Text = item.ExtracaoId + " " + ex.Message;

        }


      } catch (System.Exception x) {
        // An outer failure only raises a toast. The view returned may then be unfilled.
        GToast.Show("Erro Load " + x.Message, true);
      }
      return cview;
    }

    private class GViewHolder : Java.Lang.Object {
      public ExtracaoResultadoInfo item;
      public TextView tvtipo;

      public TextView tvextracao;

    }

    private GViewHolder GetViewHolder(View v) {
      return v.Tag as GViewHolder;
    }
  }
}
