/*
 * Draws one odd cell of an event and lets a tap add or remove that odd in the shared bet held by
 * EmitirRalroZaAct.Currentx.Aposta. AtualizarOdd stores the event, market and odd data, and
 * RefreshBackGroundOdd then picks a look from the bet's membership and the state from
 * Utils.GetEstadoOdd. RefreshMais is a separate "+" cell mode that reads only the bet and the
 * adapter groups. A recent change in the quote makes the cell blink, and the cell repaints when
 * the blink ends.
 */
using System;
using System.Linq;
using Android.Content;
using Android.Graphics;
using Android.Util;
using Android.Views;
using Android.Views.Animations;
using BelroVan.Pcl.Dto;
using Android.Widget;
using Object = Java.Lang.Object;



namespace com.obvovio.droid.agent
{
	public class GTextViewOdd : GTextView
	{
		public static Color CorOddSelecionada = Color.ParseColor ("#ffffff");
		public static Color CorOddNaoSelecionada = Color.ParseColor ("#1f1f1f");
		public static Color CorOddUp = Color.ParseColor ("#ffffff");
		public static Color CorOddDown = Color.ParseColor ("#ffffff");
		public int Sequencia;

		private EventoOddRootWorkForce EOP;
		public long evtid;
		public int modaid;
		private EventoOdd.ENEstadoOdd Estado;

		/// <summary>
		/// Stays true until AtualizarOdd sets it. It is only passed on to Utils.GetEstadoOdd.
		/// </summary>
		private bool validalive = true;

		public GTextViewOdd (Context c) : base (c)
		{
			SetTextSize (Android.Util.ComplexUnitType.Sp, 14);

		}

		public GTextViewOdd (Context c, IAttributeSet att) : base (c, att)
		{
			SetTextSize (Android.Util.ComplexUnitType.Sp, 14);
		}

		public GTextViewOdd (Context c, IAttributeSet att, int defs) : base (c, att, defs)
		{
			SetTextSize (Android.Util.ComplexUnitType.Sp, 14);
		}

		protected GTextViewOdd (IntPtr javaReference, Android.Runtime.JniHandleOwnership transfer) : base (javaReference, transfer)
		{
		}

		public void RefreshMais ()
		{
			RefreshBackGroundMais ();
		}

		private void RefreshBackGroundMais ()
		{
			try {
			
				// An evtid of 0 matches nothing, so the cell shows "+".
				var om = EmitirRalroZaAct.Currentx.Aposta.Odds.FirstOrDefault (x => evtid != 0 && x.EventoId == evtid);

				// Shows "+" when the event has no chosen odd, or when the chosen odd matches a
				// grouped odd in the adapter by market, odd and range. Otherwise it shows the
				// chosen quote.
				if (om==null || EmitirRalroZaAct.Currentx.EventosAdp.GrupoOddOdds.FirstOrDefault(x=>x.MercadoId==om.MercadoId && x.Odd==om.Odd && x.Faixa==om.Faixa)!=null)
				{
					SetBackgroundResource (Resource.Drawable.casa_odd_unselected_bet);
					SetTextColor (CorOddNaoSelecionada);
					Text = "+";
				}
				else {
					SetBackgroundResource (Resource.Drawable.casa_odd_selected_back);
					SetTextColor (CorOddSelecionada);
					Text =om.Cotacao.ToString("#,##0.00");
				}


			} catch (Exception e) {
				
			}
		}

		public void SetarSequenciaOdd (int seq)
		{
			Sequencia = seq;

			if (Contexto.Ctx.HasAgente) {
				// The handler is attached only when an agent is present. Each call attaches one
				// more handler.
				Click += (s, e) => {
					
					var pi = EmitirRalroZaAct.Currentx.Aposta.OddParticipa (evtid, EOP.MI, EOP.Od, EOP.Fa);


					// An odd already in the bet can still be clicked even when inactive, so it can
					// be taken out.
					if (pi || Estado== EventoOdd.ENEstadoOdd.VisivelAtiva)
					{
						EmitirRalroZaAct.Currentx.Aposta.ClicouOddxx (
							evtid,() => { RefreshBackGroundOdd (); },EOP.MI,EOP.Od,EOP.Fa,EOP.Co);
					}
				};
			}

		}

		public void ClearOdd ()
		{
			EOP = null;
		}

		/// <summary>
		/// Returns 1 when the odd was painted and 0 when the cell was hidden. The event ids are
		/// stored either way.
		/// </summary>
		public int AtualizarOdd (EventoWorkForce evt, EventoOddRootWorkForce eop,bool validalive)
		{
			this.evtid = evt.EI;
			modaid = evt.MI;
			EOP = eop;
			this.validalive = validalive;

			if (eop!=null) {
				RefreshBackGroundOdd ();
				return 1;
			} else {
				Visibility=ViewStates.Invisible;
				return 0;
			}
		}

		public void RefreshBackGroundOdd ()
		{
			try {
				Estado = Utils.GetEstadoOdd (EOP,validalive);
				var me = EmitirRalroZaAct.Currentx.Aposta.OddParticipa (evtid, EOP.MI, EOP.Od,EOP.Fa);

				// An odd in the bet that is no longer active is removed. The call then repeats so
				// the cell is painted as not chosen.
				if (me && Estado!=EventoOdd.ENEstadoOdd.VisivelAtiva )
				{
					EmitirRalroZaAct.Currentx.Aposta.RetirarOdd (evtid);

					RefreshBackGroundOdd ();
					return;
				}
				
				// A chosen odd shows its quote whatever its state, and it never blinks.
				if (me)
				{
					Visibility=ViewStates.Visible;
					SetBackgroundResource(Resource.Drawable.casa_odd_selected_back);
					SetTextColor(CorOddSelecionada);
					Text = EOP.Co.ToString("#,##0.00");
					return;
				}


				switch (Estado) {
					case EventoOdd.ENEstadoOdd.Invisivel:
						Visibility = ViewStates.Invisible;
						break;
					case EventoOdd.ENEstadoOdd.VisivelAtiva:
						Visibility = ViewStates.Visible;
						SetBackgroundResource(Resource.Drawable.casa_odd_unselected_bet);
						SetTextColor(CorOddNaoSelecionada);
						Text = EOP.Co.ToString("#,##0.00");
						
						ResolvePiscar ();
						break;
					case EventoOdd.ENEstadoOdd.VisivelInativa:
						Visibility = ViewStates.Visible;
						SetBackgroundResource(Resource.Drawable.casa_odd_unselected_bet_disabled);
					
						SetTextColor(CorOddNaoSelecionada);
						// An inactive odd shows a disabled background and no quote.
						Text = "";
						break;
				}
			} catch (Exception e) {
				GToast.Show( "err Atu Cot " + e.Message, true, ToastLength.Short);
			}
		}

		private void ResolvePiscar ()
		{
			try {

				// Blinks only when the quote changed in the last 10 seconds and has a known
				// direction. For example, a change 12 seconds ago returns here with no blink.
				if (DateTime.Now.Subtract (EOP.CoAlt).TotalSeconds > 10
				    || EOP.Di == EventoOddRootWorkForce.ENDirecao.Indefinido) {
					return;
				}

				switch (EOP.Di) {
					case EventoOddRootWorkForce.ENDirecao.Aumento:
						SetBackgroundResource(Resource.Drawable.cota_up);
					
						SetTextColor(CorOddUp);
						break;
					case EventoOddRootWorkForce.ENDirecao.Reducao:
						SetBackgroundResource(Resource.Drawable.cota_down);
					
						SetTextColor(CorOddDown);
						break;
				}

				// Fades from 30% to full opacity over 700 ms. It reverses 3 times, so four passes
				// take about 2.8 s.
				var a = new AlphaAnimation (0.3f, 1.0f);
				a.Duration = 700;
				a.StartOffset = 1;
				a.RepeatMode = RepeatMode.Reverse;
				a.RepeatCount = 3;

				// The direction is cleared before the repaint in AnimationEnd. That repaint runs
				// this method again, so the early return stops the blink from looping.
				EOP.Di = EventoOddRootWorkForce.ENDirecao.Indefinido;
				a.AnimationEnd += (s, e) => {
					try {
						RefreshBackGroundOdd ();
					} catch (Exception er) {
						GToast.Show( "erro blink " + er.Message, true, ToastLength.Short);
					}
				};


				StartAnimation (a);
			} catch (Exception e) {
				GToast.Show( "erro blink " + e.Message, true, ToastLength.Short);
			}
		}
	}
}
