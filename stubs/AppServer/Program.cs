// Stand-in for the app's back-end server: the HTTP/JSON service under api/v1 that the app's RestClient calls.
// Bound to 127.0.0.1 (http://127.0.0.1:5080 unless --urls says otherwise). Request and response bodies are the
// VB library's classes, read and written with Newtonsoft.Json as the app does; a gzip request body
// (Content-Encoding gzip or deflate) is inflated; the SessaoToken header handed out at logon is required under api/v1/root;
// a failure answers with an Erro body (Mensagem, Detalhes) and a 4xx/5xx status.
using System.IO.Compression;
using AppServer;
using BelroVan.Pcl.Dto;
using Newtonsoft.Json;

var builder = WebApplication.CreateBuilder(args);
builder.Logging.SetMinimumLevel(LogLevel.Warning);
if (string.IsNullOrEmpty(builder.Configuration["urls"])) builder.WebHost.UseUrls("http://127.0.0.1:5080");
var app = builder.Build();
Api.State = State.Load(Path.Combine(AppContext.BaseDirectory, "data.json"));
Endpoints.Map(app);
app.Run();

namespace AppServer
{
	// What a handler gets besides the request body: the state, the caller's session and the route values.
	public class Call(HttpContext http, State s, Sessao sessao)
	{
		public HttpContext Http = http;
		public State S = s;
		public Sessao Sessao = sessao;
		public Usuario U => Sessao?.Usuario ?? throw new ApiErro(401, "Sessão inválida ou expirada");
		public string this[string k] => Http.Request.RouteValues[k]?.ToString() ?? Http.Request.Query[k].ToString();
		public long N(string k) => long.TryParse(this[k], out var v) ? v : throw new ApiErro(400, "Parâmetro inválido: " + k);
		public DateTime Dia(string k) => DateTime.ParseExact(this[k], "yyyyMMdd", null);
		// The stand-in's own address as the caller reached it.
		public string Host => Http.Request.Scheme + "://" + Http.Request.Host;
	}

	public static class Api
	{
		public static State State;
		static WebApplication app;
		public static void Use(WebApplication a) => app = a;

		// Maps path to a handler that takes the body as TReq and answers TResp.
		public static void Post<TReq, TResp>(string path, Func<TReq, Call, TResp> h) =>
			app.MapPost(path, (HttpContext c) => Run(c, path, async () => JsonConvert.DeserializeObject<TReq>(await Body(c.Request)), (q, call) => h(q, call)));

		public static void Get<TResp>(string path, Func<Call, TResp> h) =>
			app.MapGet(path, (HttpContext c) => Run<object, TResp>(c, path, () => Task.FromResult<object>(null), (_, call) => h(call)));

		static async Task<string> Body(HttpRequest r)
		{
			using var ms = new MemoryStream();
			await r.Body.CopyToAsync(ms);
			var b = ms.ToArray();
			var enc = r.Headers.ContentEncoding.ToString();
			if (!enc.Contains("gzip") && !enc.Contains("deflate")) return System.Text.Encoding.UTF8.GetString(b);
			Stream z = enc.Contains("gzip") ? new GZipStream(new MemoryStream(b), CompressionMode.Decompress) : new DeflateStream(new MemoryStream(b), CompressionMode.Decompress);
			using var sr = new StreamReader(z);
			return await sr.ReadToEndAsync();
		}

		static async Task Run<TReq, TResp>(HttpContext c, string path, Func<Task<TReq>> read, Func<TReq, Call, TResp> h)
		{
			object resp;
			try
			{
				var req = await read();
				lock (State)
				{
					State.Sessoes.TryGetValue(c.Request.Headers["SessaoToken"].ToString(), out var s);
					if (s == null && path.Contains("/root/", StringComparison.OrdinalIgnoreCase))
						throw new ApiErro(401, "Sessão inválida ou expirada");
					resp = h(req, new Call(c, State, s));
				}
				c.Response.StatusCode = 200;
			}
			catch (Exception ex)
			{
				var e = ex as ApiErro ?? ex.InnerException as ApiErro;
				c.Response.StatusCode = e?.Status ?? 500;
				resp = new Erro { Mensagem = ex.Message, Interno = e == null ? ex.ToString() : "", Detalhes = new List<ErroDetalhe>() };
				Console.WriteLine($"{c.Request.Method} {c.Request.Path} -> {c.Response.StatusCode} {ex.Message}");
			}
			c.Response.ContentType = "application/json; charset=utf-8";
			await c.Response.WriteAsync(JsonConvert.SerializeObject(resp, Saida));
		}

		// Answers carry the VB classes' members only, not what the data file adds to them (results, markets...).
		static readonly JsonSerializerSettings Saida = new() { ContractResolver = new SoClassesVb() };
		class SoClassesVb : Newtonsoft.Json.Serialization.DefaultContractResolver
		{
			protected override IList<Newtonsoft.Json.Serialization.JsonProperty> CreateProperties(Type type, MemberSerialization ms) =>
				base.CreateProperties(type, ms).Where(p => p.DeclaringType?.Assembly != typeof(Api).Assembly).ToList();
		}
	}
}
