/*
 * Keeps one PubNub connection per logged-in session and routes incoming messages to handlers
 * registered for each channel. Conectar builds the client from the keys in Contexto.Ctx.AuthResp,
 * attaches M, P and S as the listener, and subscribes the base channels, whose messages go to
 * Contexto.Ctx.ProcessarGMsgW. Desconectar clears the handler table and destroys the client. The
 * handler table Acoes, keyed by uppercase channel name, is shared by subscribe, unsubscribe and
 * dispatch, and ResolveConectar treats an empty table as the disconnected state. The static
 * Publicar helpers send text messages through the instance held in Contexto.Ctx.RealTClient.
 */
namespace com.obvovio.droid.agent
{
	using System;
	using System.Collections.Generic;
	using System.Diagnostics;
	using System.Linq;

	using Android.Content;
	using Android.Graphics;
	using Android.OS;
	using Android.Runtime;
	using Android.Util;
	using Android.Views;
	using Android.Views.InputMethods;
	using Android.Widget;

	using Newtonsoft.Json;

	using BelroVan.Pcl.Dto;

	using PubnubApi;
	public class RealTClient
	{
		public Pubnub Pn;
		/// <summary>
		/// Handlers for each channel. Keys are always uppercased by Assinar and
		/// AssinarCanalAdicional, so every lookup must uppercase too, and one channel may hold
		/// several handlers.
		/// </summary>
		private Dictionary<string, List<Action<GMsg>>> Acoes;
		private List<string> CanaisTemporariois;
		public RealTClient()
		{
			this.Acoes = new Dictionary<string, List<Action<GMsg>>>();
			// Every completed login or logout tears the connection down and rebuilds it only when
			// a user is present, so channel names tied to the user are recomputed. The constructor
			// itself never connects.
			Contexto.Ctx.LogOnOutFinishedx += (object s, EventArgs e) =>
			{
				this.Desconectar();
				if (Contexto.Ctx.HasUsuario)
				{
					this.Conectar();
				}
			};
		}
		public string CanalGeral
		{
			get
			{
				return "GERAL";
			}
		}
		public string CanalGeral2
		{
			get
			{
				return "GERAL2";
			}
		}
		public string CanalDispositivo
		{
			get
			{
				return "DIID:" + Utils.GetDispositivoId(true);
			}
		}
		public string CanalUsuario
		{
			get
			{
				// With no user logged in this returns an empty string, so CanaisBase and GetUuid
				// then carry an empty segment.
				if (!Contexto.Ctx.HasUsuario)
				{
					return "";
				}
				return "USID:" + Contexto.Ctx.AuthResp.Identidade.UsuarioId.ToString();
			}
		}
		public string CanalApp
		{
			get
			{
				return "APID:" + Contexto.AppId;
			}
		}
		public string CanalRoteiro
		{
			get
			{
				if (!Contexto.Ctx.HasAgente)
				{
					return "";
				}
				// The cast assumes the agent's Agencia is an AgenciaBaseWorkForceII; any other
				// type throws InvalidCastException here.
				return "ROID:" + ((AgenciaBaseWorkForceII)Contexto.Ctx.AuthResp.ConfigsAgente.Agencia).RoteiroId.ToString();
			}
		}
		/// <summary>
		/// Joins the device, user and app channel names with '|'. For example, user 42 gives
		/// DIID:&lt;device&gt;|USID:42|APID:&lt;app&gt;, which Conectar uses as the PubNub UUID.
		/// </summary>
		public string GetUuid()
		{
			return this.CanalDispositivo + "|" + this.CanalUsuario + "|" + this.CanalApp;
		}
		/// <summary>
		/// Base channel set subscribed by Conectar. Entries can be empty strings when there is no
		/// user or no agent.
		/// </summary>
		private string[] CanaisBase()
		{
			string[] a = new string[]
				{
					this.CanalGeral, this.CanalDispositivo, this.CanalUsuario, this.CanalApp, this.CanalRoteiro, "ATUEXT", "ATUMODALIDADEEVENTO", this.CanalGeral2 };
			return a;
		}
		private void Conectar()
		{
			try
			{
				if (Utils.ISDebugEstacao())
				{
					GToast.Show("Ligando pn", true, global::Android.Widget.ToastLength.Short);
					Contexto.Ctx.Logger.Enviarx("logando pn", "");
				}
				PNConfiguration a = new PNConfiguration();
				a.PublishKey = Contexto.Ctx.AuthResp.RealtimePublishKey;
				a.SubscribeKey = Contexto.Ctx.AuthResp.RealtimeSubscribeKey;
				a.CipherKey = "CIPHER_KEY_PLACEHOLDER";
				a.Secure = true;
				a.Uuid = this.GetUuid();
				// Timeouts are in seconds. The subscribe timeout is 10 seconds longer than the
				// 300-second presence timeout.
				a.SubscribeTimeout = 310;
				a.NonSubscribeRequestTimeout = 300;
				a.HeartbeatNotificationOption = global::PubnubApi.PNHeartbeatNotificationOption.All;
				a.PresenceTimeout = 300;
				a.SetPresenceTimeoutWithCustomInterval(300, 0);
				a.ReconnectionPolicy = global::PubnubApi.PNReconnectionPolicy.LINEAR;
				this.Pn = new Pubnub(a);
				// Incoming messages, presence events and status events reach M, P and S
				// respectively.
				this.Pn.AddListener(new SubscribeCallbackExt(this.M, this.P, this.S));
				// This must run after Pn is assigned, because Assinar subscribes through it. If
				// anything above throws, Acoes stays empty, so a later ResolveConectar can try
				// again.
				this.Assinar(this.CanaisBase(), (GMsg r) =>
				{
					Contexto.Ctx.ProcessarGMsgW(r, "");
				});
			}
			catch (Exception ex)
			{
				Utils.Nada(ex);
			}
		}

		/// <summary>
		/// Time of the last recorded internet-connection error. It starts at 1970 so the first such
		/// error always passes the one-minute check in S.
		/// </summary>
		private DateTime lasterrornet = new DateTime(1970, 1, 1);

		/// <summary>
		/// Dispatch uppercases the message's channel, matches it against Acoes, and calls each
		/// registered handler with the payload parsed by GMsg.create. Every handler runs in its own
		/// try, so one that throws does not stop the rest.
		/// </summary>
		public void M(Pubnub p, PNMessageResult<object> y)
		{
			try
			{
				if (y.Message != null && y.Channel != null)
				{
					var entrada = this.Acoes.FirstOrDefault((KeyValuePair<string, List<Action<GMsg>>> x) => x.Key == y.Channel.ToUpper());
					if (!entrada.Equals(null))
					{
						GMsg r = GMsg.create(y.Message.ToString());
						foreach (var l in entrada.Value)
						{
							try
							{
								l(r);
							}
							catch (Exception ex)
							{
								Utils.Nada(ex);
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				Utils.Nada(ex);
			}
		}
		public void P(Pubnub p, PNPresenceEventResult y)
		{
		}

		private DateTime LastErroTs = System.DateTime.Now.AddHours(-2.00);

		/// <summary>
		/// Only errors whose information text contains "Internet connection problem" count, and
		/// lasterrornet is refreshed at most once per minute. An error 30 seconds after the last
		/// recorded one leaves it unchanged; one 90 seconds later updates it.
		/// </summary>
		public void S(Pubnub p, PNStatus y)
		{
			try
			{
				if (y.Error)
				{
					if (y.ErrorData != null && y.ErrorData.Information.IndexOf("Internet connection problem") >= 0)
					{
						if (System.DateTime.Now.Subtract(this.lasterrornet).TotalMinutes > 1.00)
						{
							this.lasterrornet = System.DateTime.Now;
						}
					}
				}
			}
			catch (Exception ex)
			{

			}
		}
		/// <summary>
		/// Clearing Acoes first matters because ResolveConectar treats an empty table as
		/// disconnected. Each teardown step has its own try, so a failed unsubscribe still lets
		/// Destroy and the null assignment run.
		/// </summary>
		private void Desconectar()
		{
			if (Utils.ISDebugEstacao())
			{
				GToast.Show("Desligando pn", true, global::Android.Widget.ToastLength.Short);
				Contexto.Ctx.Logger.Enviarx("desligandi pn", "");
			}
			try
			{
				this.Acoes.Clear();
				this.Pn.UnsubscribeAll<string>();
			}
			catch (Exception ex)
			{

			}
			try
			{
				this.Pn.Destroy();
			}
			catch (Exception ex)
			{

			}
			try
			{
				this.Pn = null;
			}
			catch (Exception ex)
			{

			}
		}
		/// <summary>
		/// Null or empty names are ignored. The handlers are dropped before unsubscribing, so M
		/// stops calling them even if the unsubscribe call fails.
		/// </summary>
		public void CancelarAssinatura(string canal)
		{
			if (string.IsNullOrEmpty(canal))
			{
				return;
			}
			try
			{
				if (this.Acoes.ContainsKey(canal.ToUpper()))
				{
					this.Acoes.Remove(canal.ToUpper());
				}
				this.Pn.Unsubscribe<string>().Channels(new string[]
				{
					canal.ToUpper()
				}).Execute();
			}
			catch (Exception ex)
			{

			}
		}
		/// <summary>
		/// A null name throws NullReferenceException here, unlike CancelarAssinatura, which ignores
		/// it.
		/// </summary>
		public bool CanalAssinado(string canal)
		{
			return this.Acoes.ContainsKey(canal.ToUpper());
		}
		/// <summary>
		/// Uppercases the caller's array in place, then subscribes. Handlers are recorded only
		/// after Execute returns without throwing, and f is appended, so calling twice for one
		/// channel registers f twice.
		/// </summary>
		private void Assinar(string[] canais, Action<GMsg> f)
		{
			try
			{
				for (int i = 0; i < canais.Length; i++)
				{
					canais[i] = canais[i].ToUpper();
				}
				this.Pn.Subscribe<string>().Channels(canais).Execute();
				foreach (string key in canais)
				{
					if (!this.Acoes.ContainsKey(key))
					{
						this.Acoes.Add(key, new List<Action<GMsg>>());
					}
					this.Acoes[key].Add(f);
				}
			}
			catch (Exception ex)
			{
				Utils.Nada(ex);
			}
		}
		/// <summary>
		/// Re-subscribes all current channels plus the new one. The handler f is registered only
		/// for the new channel.
		/// </summary>
		public void AssinarCanalAdicional(string canal, Action<GMsg> f)
		{
			// A channel that is already registered returns without adding f, unlike Assinar, which
			// appends.
			if (this.Acoes.ContainsKey(canal.ToUpper()))
			{
				return;
			}
			List<string> list = new List<string>();
			foreach (KeyValuePair<string, List<Action<GMsg>>> current in this.Acoes)
			{
				list.Add(current.Key.ToUpper());
			}
			list.Add(canal.ToUpper());
			try
			{
				this.Pn.Subscribe<string>().Channels(list.ToArray()).Execute();
				// f is recorded only after the subscribe call succeeds.
				this.Acoes.Add(canal.ToUpper(), new List<Action<GMsg>>());
				this.Acoes[canal.ToUpper()].Add(f);
			}
			catch (Exception ex)
			{
				Utils.Nada(ex);
			}
		}
		/// <summary>
		/// Sends "|tipo|conteudo" by POST to the uppercased channel; for example, tipo DEBUG with
		/// content {} gives "|DEBUG|{}". The result callback ignores the outcome and exceptions are
		/// swallowed, so publishing never reports failure.
		/// </summary>
		private void PublicarCore(string canal, string tipo, string conteudo, bool store = false)
		{
			if (Contexto.Ctx == null || Contexto.Ctx.RealTClient == null)
			{
				return;
			}
			try
			{
				string msg = "|" + tipo + "|" + conteudo;
				this.Pn.Publish().Message(msg).Channel(canal.ToUpper()).ShouldStore(store).UsePOST(true).Async(new PNPublishResultExt(delegate (PNPublishResult result, PNStatus status)
				{
				}));
			}
			catch (Exception ex)
			{

			}
		}
		/// <summary>
		/// Does nothing except on a debug station. It appends the JSON of obj to the text, defaults
		/// Origem to the device id, and publishes on channel DEBUGT.
		/// </summary>
		public static void PublicarDebugT(GActivity actalert, string deb, string orig = "", object obj = null)
		{
			if (Contexto.Ctx == null || Contexto.Ctx.RealTClient == null)
			{
				return;
			}
			try
			{
				if (!Utils.ISDebugEstacao())
				{
					return;
				}
				GMsgDebug gMsgDebug = new GMsgDebug();
				gMsgDebug.Emissao = DateTime.Now;
				gMsgDebug.Debug = deb;
				gMsgDebug.Origem = orig;
				if (obj != null)
				{
					gMsgDebug.Debug = gMsgDebug.Debug + " " + Utils.SerializeToString(obj, Formatting.None);
				}
				if (string.IsNullOrEmpty(orig))
				{
					gMsgDebug.Origem = Utils.GetDispositivoId(true);
				}
				string msg = Utils.SerializeToString(gMsgDebug, Formatting.None);
				if (Contexto.Ctx.RealTClient == null)
				{
					return;
				}
				RealTClient.Publicar("DEBUGT", "DEBUGT", msg);
			}
			catch (Exception ex)
			{
				Utils.Nada(ex);
			}
		}
		public static void PublicarDebug(string d)
		{
			if (Contexto.Ctx == null || Contexto.Ctx.RealTClient == null)
			{
				return;
			}
			GMsgDebug d2 = new GMsgDebug(d, "");
			RealTClient.Publicar("DEBUG", "DEBUG", Utils.SerializeToString(d2, Formatting.None));
		}
		public static void PublicarDebug(GMsgDebug d)
		{
			if (Contexto.Ctx == null || Contexto.Ctx.RealTClient == null)
			{
				return;
			}
			RealTClient.Publicar("DEBUG", "DEBUG", Utils.SerializeToString(d, Formatting.None));
		}
		/// <summary>
		/// Routes every static publish through the shared instance in Contexto.Ctx, with storage
		/// off.
		/// </summary>
		private static void Publicar(string canal, string tipo, string msg)
		{
			if (Contexto.Ctx == null || Contexto.Ctx.RealTClient == null)
			{
				return;
			}
			Contexto.Ctx.RealTClient.PublicarCore(canal, tipo, msg, false);
		}
		/// <summary>
		/// Tears down only when a client object exists, so repeated calls after a disconnect do
		/// nothing.
		/// </summary>
		public static void ResolveDesconectar()
		{
			try
			{
				if (Contexto.Ctx != null && Contexto.Ctx.RealTClient != null && Contexto.Ctx.RealTClient.Pn != null)
				{
					Contexto.Ctx.RealTClient.Desconectar();
				}
			}
			catch (Exception ex)
			{

			}
		}
		/// <summary>
		/// Reconnects only when no handlers are registered and a user is logged in, so calling it
		/// while connected has no effect.
		/// </summary>
		public static void ResolveConectar()
		{
			try
			{
				if (Utils.ISDebugEstacao())
				{
					Contexto.Ctx.Logger.Enviarx("resolve 1", "");
				}
				if (Contexto.Ctx != null && Contexto.Ctx.RealTClient != null && Contexto.Ctx.RealTClient.Acoes.Count == 0)
				{
					if (Utils.ISDebugEstacao())
					{
						Contexto.Ctx.Logger.Enviarx("resolve 2", "");
					}
					if (Contexto.Ctx.HasUsuario)
					{
						Contexto.Ctx.RealTClient.Conectar();
					}
					if (Utils.ISDebugEstacao())
					{
						Contexto.Ctx.Logger.Enviarx("resolve 3", "");
					}
				}
			}
			catch (Exception ex)
			{

			}
		}
		/// <summary>
		/// tipo is uppercased; msg goes unchanged to channel SERVERAV.
		/// </summary>
		public static void PublicarServerAV(string tipo, string msg)
		{
			if (Contexto.Ctx == null || Contexto.Ctx.RealTClient == null)
			{
				return;
			}
			try
			{
				Contexto.Ctx.RealTClient.PublicarCore("SERVERAV", tipo.ToUpper(), msg, false);
			}
			catch (Exception ex)
			{
				Utils.Nada(ex);
			}
		}
	}
}
