using System;
using System.Collections.Generic;
using System.Linq;

using Android.Views;
using Android.Graphics;
using Android.Widget;

using BelroVan.Pcl.Dto;
using ENTipo = BelroVan.Pcl.Dto.Extracao.ENTipo;
using static BelroVan.Pcl.Dto.Aposta;

namespace com.obvovio.droid.agent {
	/// <summary>
	/// Apesar deste Picker parecer um componente da UI, ele não estende View.
	/// Isto, pois, ele não serve apenas para esta finalidade, podendo também ser instanciado sem
	/// estar associado à uma View. Neste caso, ele serve como uma fonte de dados, para qualquer necessidade 
	/// que seja.
	/// </summary>
	public class StatusApostaPickerx {
		public List<string> Itens = loadItens();
		/// <summary>
		/// The committed choice. It changes only at creation or when OK passes ValidarLista.
		/// </summary>
		public List<ENStatus> Selecionados = new List<ENStatus>();

		private GActivity act;
		private Button b;
		private bool multip;
		/// <summary>
		/// qtmin and qtmax bound how many labels may be chosen, and a value of -1 turns that check
		/// off.
		/// </summary>
		private int qtmin;
		private int qtmax;
		private StatusApostaAdp saadp;

		public StatusApostaPickerx() {
		}

		/// <summary>
		/// E -> Enumarativo, S -> String descritivo
		/// Converte uma lista de strings descritivas em uma lista de ENStatus
		/// </summary>
		/// <returns>The status s2 status e.</returns>
		/// <param name="ss">Ss.</param>
		public static List<ENStatus> StatusS2StatusE(List<string> ss) {
			// The single label Processada yields two statuses, Premiada and Apurada, so the result
			// can be longer than the input. Unrecognised labels are dropped, and the output order
			// follows these checks rather than the input order.
			List<ENStatus> r = new List<ENStatus>();

			if (ss.Contains("Aberta")) {
				r.Add (ENStatus.Aberta);
			}

			if (ss.Contains("Processada")) {
				r.Add (ENStatus.Premiada);
			}

			if (ss.Contains("Cancelada")) {
				r.Add (ENStatus.Cancelada);
			}

			if (ss.Contains("Estornada")) {
				r.Add (ENStatus.Estornada);
			}

			if (ss.Contains("Processada")) {
				r.Add (ENStatus.Apurada);
			}

			if (ss.Contains("Processamento Parcial")) {
				r.Add (ENStatus.ProcessamentoParcial);
			}

			return r;
		}

		/// <summary>
		/// E -> Enumarativo, S -> String descritivo
		/// Converte um lista de ENStatus em uma lista de strings descritivas
		/// </summary>
		/// <returns>The status e2 status s.</returns>
		/// <param name="ss">Ss.</param>
		public static List<string> StatusE2StatusS(List<ENStatus> ss) {
			List<string> r = new List<string>();
			if (ss.Contains (ENStatus.Aberta)) {
				r.Add ("Aberta");
			}
			// Premiada and Apurada both collapse into Processada, so a list holding both yields a
			// single label. This reverses the split made in StatusS2StatusE.
			if (ss.Contains (ENStatus.Premiada) || ss.Contains (ENStatus.Apurada)) {
				r.Add ("Processada");
			}
			if (ss.Contains (ENStatus.Cancelada)) {
				r.Add ("Cancelada");
			}
			if (ss.Contains (ENStatus.Estornada)) {
				r.Add ("Estornada");
			}
			if (ss.Contains (ENStatus.ProcessamentoParcial)) {
				r.Add ("Processamento Parcial");
			}
			return r;
		}

		private static List<string> loadItens() {
			List<string> r = new List<string> ();
			r.Add ("Aberta");
			r.Add ("Estornada");
			r.Add ("Cancelada");
			r.Add ("Processamento Parcial");
			r.Add ("Processada");
     		return r;
		}

		public static StatusApostaPickerx CreateStatusApostaPickerMultiplex(GActivity act, Button b, bool todosdef, int qtmin = 0, int qtmax = -1) {
			StatusApostaPickerx r = new StatusApostaPickerx (); 
			r.act = act;
			r.b = b;
			r.multip = true;
			r.qtmin = qtmin; 
			r.qtmax = qtmax;
			if (todosdef) {
				r.Selecionados.AddRange (Enum.GetValues (typeof(BelroVan.Pcl.Dto.Aposta.ENStatus)).Cast<BelroVan.Pcl.Dto.Aposta.ENStatus>().ToList());
			}
			// The caption is set before the click handler is attached, so the button shows the
			// default choice right away.
			r.SetLabel ();
			r.b.Click += delegate{					
				r.Show ();
			};
			return r;
		}
			
		public static StatusApostaPickerx CreateStatusApostaPickerSinglex(GActivity act, Button b, bool mandatorio, ENStatus defd) {
			StatusApostaPickerx r = new StatusApostaPickerx (); 
			r.act = act;
			r.b = b;
			r.multip = false;
			// Mandatory means at least one status must be chosen, and qtmax 1 limits the dialog to
			// a single choice.
			r.qtmin = mandatorio ? 1 : 0; 
			r.qtmax = 1;
			r.Selecionados.Add (defd);
			r.SetLabel ();
			r.b.Click += delegate{					
				r.Show ();
			};
			return r;
		}
			
		//Apertou o OK
		public void ValidarSelecao() {
			// The confirmed statuses are counted as the dialog's labels.
			ValidarLista (StatusE2StatusS (Selecionados));
		}

		private void ValidarLista(List<string> sel) {
			// Example: with qtmin 1 and nothing chosen, the count 0 is below 1, so the message is
			// thrown for the caller to show.
			if (qtmin != -1 && sel.Count < qtmin) {
				throw new Exception ("Selecione ao menos " + qtmin.ToString() + (qtmin == 1 ? " status." : " status."));
			}
			if (qtmax != -1 && sel.Count > qtmax) {
				throw new Exception ("Selecione no máximo " + qtmax.ToString() + (qtmax == 1 ? " status." : " status."));
			}
		}

		private void Show() {										
			GDialog gd = new GDialog (act);
			View vwaux = act.LayoutInflater.Inflate(Resource.Layout.modaldgstatusaposta, null);
			ListView lv = vwaux.FindViewById<ListView>(Resource.Id.lvitens);
			Button btok = vwaux.FindViewById<Button> (Resource.Id.btok);
			Button btcan = vwaux.FindViewById<Button> (Resource.Id.btcan); 
			// The adapter is given label strings converted from the committed statuses, so the
			// dialog edits labels, not ENStatus values.
			saadp = new StatusApostaAdp (act, Itens, multip, StatusE2StatusS (Selecionados), vwaux.FindViewById<LinearLayout> (Resource.Id.llauxitens), vwaux.FindViewById<ImageView> (Resource.Id.ivopttodos), vwaux.FindViewById<ImageView> (Resource.Id.ivoptnenhum), btok);
			lv.Adapter = saadp;
			vwaux.FindViewById<Button> (Resource.Id.btok).Click += delegate {
				try {
					ValidarLista (saadp.Selecionados);
				} catch(Exception ex) {
					GToast.Show (ex.Message, true);
					return;
				}
				//Apertou o OK
				Selecionados.Clear ();
				// The adapter's labels go back through StatusS2StatusE, so choosing Processada
				// stores both Premiada and Apurada.
				Selecionados.AddRange (StatusS2StatusE (saadp.Selecionados));
				SetLabel ();
				gd.Dismiss();
			};
			vwaux.FindViewById<Button> (Resource.Id.btcan).Click += delegate {
				gd.Dismiss ();
			};
			gd.SetContentView (vwaux);
			gd.Show (GravityFlags.Center, -1, 20, -1, -1);
			// This fires on any dismissal, whether OK, Cancel or another cause, so a listener
			// cannot tell a confirmed change from a cancel.
			gd.DismissEvent += delegate {
				if (PickerClosed != null) {
					PickerClosed (this, new EventArgs ());
				}
			};
		}

		private void SetLabel() {
            if (Selecionados.Count == 0)
            {
                b.Text = "Nenhum";
            }
            else if (TodosSelecionados()) {
				b.Text = "Todos";
			} else {
				string s = "";
				foreach(ENStatus enStatus in Selecionados) {
					// Statuses are joined with commas in the order of Selecionados, each name
					// passed through Capitalize.
					s += (s == "" ? "" : ",") + enStatus.ToString().Capitalize();
				}
				b.Text = s;
			}
		}

		public bool TodosSelecionados() {
			// Counting labels makes Premiada plus Apurada count once, as Processada. Only when all
			// five labels are present does the count equal Itens.Count.
			return (StatusE2StatusS (Selecionados).Count == Itens.Count) && (Itens.Count > 0);
        }
       
        public string GetIn(bool todosvazio, string campo, bool and = true) {
			if (todosvazio && TodosSelecionados ()) {
				return "";
			}
			string s = "";
			// Each selected status is written as its numeric value, and an empty choice becomes
			// -1. For example, campo Status with values 0 and 2 gives " And Status In ( 0,2 ) ".
			foreach(ENTipo ent in Selecionados) {
				s += (s == "" ? "" : ",") + Convert.ToInt16 (ent).ToString ();
			}
			if (s == "") {
				s = "-1";
			}
			return (and ? " And " : "") + campo + " In ( " + s + " ) ";
        }


		public delegate void PickerClosedEventHandler(object sender, EventArgs v);
		public event PickerClosedEventHandler PickerClosed;
	}
}
