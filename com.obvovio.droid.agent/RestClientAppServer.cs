/*
 * Sends JSON requests over HTTP and returns the response bodies, either as raw strings or
 * deserialized into a requested type. Each call builds a fresh HttpClient through CreateClient,
 * whose RestClientHandler adds the session token and any extra headers as the request goes out.
 * The URL comes from GetFullPath, and request bodies from CriarContent, which gzips them by size
 * or by choice. Every response goes through TratarErrox, which throws on non-success statuses, and
 * every exception inside a call is rewrapped by Tratarerro3 before it reaches the caller.
 * RestClientAppServer changes only where the base URL and timeout come from.
 */
using BelroVan.Pcl.Dto;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using Android.Widget;


namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Client whose base URL and timeout are read from Ctx on each request, so changes apply
    /// without creating a new client.
    /// </summary>
    public class RestClientAppServer : RestClient
    {
        /// <summary>
        /// The empty URL and zero timeout given to the base are never read, because both properties
        /// that read them are overridden below.
        /// </summary>
        public RestClientAppServer() : base("",0) {
            
        }
        public override string Url
        {
            get
            {
                // Ctx is dereferenced each time a request starts, so it must be set before the
                // first call.
                return Contexto.Ctx.InitialAppServiceUrl;
            }
        }
        public override int TimeOut
        {
            get
            {
                // Taken as seconds, since CreateClient passes it as the seconds argument of
                // TimeSpan.
                return Contexto.Ctx.AppServiceTimeOut;
            }
        }
    }

    public class RestClient
    {

        /// <summary>
        /// Chooses request-body compression in CriarContent: Default decides by length, Sim always
        /// gzips and Nao never does.
        /// </summary>
        public enum ENCompress
        {
            Default,
            Sim,
            Nao
        }
        private int pTimeout;
        private string pUrl = "";
        public RestClient(string url_, int timeouts_)
        {
            pUrl = url_;
            pTimeout = timeouts_;
        }
        public virtual string Url
        {
            get { return pUrl; }
        }
        public virtual int TimeOut
        {
            get { return pTimeout; }
        }
        /// <summary>
        /// With Default, request bodies shorter than this many characters are sent uncompressed;
        /// for example, a 150-character JSON body goes out as plain text.
        /// </summary>
        public int MinLenghtCompressRequestContentx = 200;




        /// <summary>
        /// A new HttpClient and handler are created per call and disposed by the caller's using
        /// block.
        /// </summary>
        private HttpClient CreateClient(bool addsessaotoken = true, List<KeyValuePair<string, string>> addheader = null)
        {
            HttpClient client = new HttpClient(new RestClientHandler(addsessaotoken, addheader));
            // Limits how many bytes the client buffers for a response, and this limit also applies
            // to DownloadFile.
            client.MaxResponseContentBufferSize = 9999999;
            // TimeOut is in seconds. Zero gives a zero TimeSpan, which HttpClient rejects.
            client.Timeout = new TimeSpan(0, 0, TimeOut);
            return client;
        }

        /// <summary>
        /// Turns a non-success response into an exception. The server's message is used when the
        /// body looks like an Erro object.
        /// </summary>
        private async Task TratarErrox(HttpResponseMessage resp)
        {
            // Success returns without reading the body, so the caller can still read it
            // afterwards.
            if (resp.IsSuccessStatusCode)
            {
                return;
            }
            if (Utils.ISDebugEstacao())
            {
                try
                {
                    GToast.Show("Status code:" + resp.StatusCode.ToString() + " is sucess:" + resp.IsSuccessStatusCode.ToString() + " " + resp.ReasonPhrase);
                }catch(Exception ex)
                {

                }
            }
            var interno = false;
            string errotxt = "";
            Erro erroobj = null;
            try
            {
                // If reading or parsing the body fails, the error is only toasted, and the
                // status-code exception below is thrown instead.
                errotxt = await resp.Content.ReadAsStringAsync();
                if (Utils.ISDebugEstacao())
                {
                    try
                    {
                        GToast.Show("errotxt " + errotxt, false, ToastLength.Long);
                    }
                    catch (Exception ex)
                    {

                    }
                }
                // This is a text check: the body must contain both "mensagem" and "detalhes", and
                // not at position 0, before it is parsed as Erro.
                if (errotxt.Length > 0 && errotxt.ToLower().IndexOf("mensagem") > 0 && errotxt.ToLower().IndexOf("detalhes") > 0)
                {
                    // The "as" cast gives null for any other result type, which also leads to the
                    // status-code path.
                    erroobj = Utils.DeserializeFromString(errotxt, typeof(Erro)) as Erro;
                    var xxxx = Environment.NewLine;
                }
            }catch(Exception ex7)
            {
                GToast.Show(ex7, "Tratar Erro");
            }
            
            // For example, a 404 whose body is plain text has no "mensagem" key, so the exception
            // carries Utils.HttpErroNome's text for that status.
            if (erroobj == null)
            {
                var ex = new Exception(Utils.HttpErroNome(resp.StatusCode));
                // The request URI is kept in Source so the failing endpoint can be seen in logs.
                ex.Source = resp.RequestMessage.RequestUri.ToString();
                throw ex;
            }

            // Every exception thrown here is caught by the calling method and rewrapped by
            // Tratarerro3, so ErroPcl ends up on the wrapper's InnerException, not on the outer
            // exception.
            var exx = new Exception(Utils.TraduzirErro(erroobj.Mensagem));
            // The raw body is attached so callers can inspect the server error.
            exx.Data.Add("ErroPcl", errotxt);
            if (interno)
            {
                exx.Data.Add("Interno", "1");
            }
            throw exx;

        }
        /// <summary>
        /// Inserts one slash between the base URL and the path. An empty path throws from
        /// Substring.
        /// </summary>
        private String GetFullPath(String path)
        {
            // For example, base "x/api" with "itens" or with "/itens" gives "x/api/itens" in both
            // cases. A base ending in a slash still gets a second one when the path has none.
            if (path.Substring(0, 1) == "/")
            {
                return Url + path;
            }
            return Url + "/" + path;
        }
        private HttpContent CriarContent(object obj, ENCompress compress)
        {
            // Serialized once. The length checked below is counted in characters, not encoded
            // bytes.
            var strcnt = Utils.SerializeToString(obj);
            var stringContent = new StringContent(strcnt, System.Text.Encoding.UTF8, "application/json");
            // For example, with Default and the threshold of 200, a 199-character body is sent
            // plain, while a body of exactly 200 characters is gzipped.
            if (compress==ENCompress.Nao || (compress==ENCompress.Default && strcnt.Length< MinLenghtCompressRequestContentx))
            {
                return stringContent;
            }
            return CompressedContent.Criar(stringContent, "gzip");
        }


        public async Task<Resp> Get<Resp>(String path, bool addsessaotoken = true, List<KeyValuePair<string, string>> addheader = null)
        {
            try
            {
                using (var httpClient = CreateClient(addsessaotoken, addheader: addheader))
                {
                    // ResponseHeadersRead returns once the headers arrive; the body is read
                    // afterwards.
                    var resp = await httpClient.GetAsync(GetFullPath(path), HttpCompletionOption.ResponseHeadersRead);
                    // Runs before the body is read, so deserialization only ever sees bodies from
                    // success responses.
                    await TratarErrox(resp);
                    var respstr = await resp.Content.ReadAsStringAsync();
                    // The cast below throws if the deserializer returns an object of another type.
                    var respobj = Utils.DeserializeFromString(respstr, typeof(Resp));
                    return (Resp)respobj;

                }
            }
            catch (Exception ex)
            {
                // The original exception becomes InnerException, so callers that need its Data
                // must look there.
                throw Tratarerro3(ex);
            }
        }
        /// <summary>
        /// Same flow as the typed Get, but the body is returned without deserialization.
        /// </summary>
        public async Task<string> Get(String path, bool addsessaotoken = true, List<KeyValuePair<string, string>> addheader = null)
        {
            try
            {
                using (var httpClient = CreateClient(addsessaotoken, addheader))
                {

                    var resp = await httpClient.GetAsync(GetFullPath(path), HttpCompletionOption.ResponseHeadersRead);
                    await TratarErrox(resp);
                    var respstr = await resp.Content.ReadAsStringAsync();
                    return respstr;

                }
            }
            catch (Exception ex)
            {
                throw  Tratarerro3(ex);
            }
        }

        public async Task<Resp> Post<Req, Resp>(String path, Req content, bool addsessaotoken = true, List<KeyValuePair<string, string>> addheader = null, ENCompress compress = ENCompress.Default)
        {
            try
            {
                using (var httpClient = CreateClient(addsessaotoken, addheader))
                {
                    // The compression choice applies only to this request body. Responses are
                    // decompressed separately by the handler.
                    var resp = await httpClient.PostAsync(GetFullPath(path), CriarContent(content, compress));
                    await TratarErrox(resp);
                    var stringobj = await resp.Content.ReadAsStringAsync();

                    object respobj = Utils.DeserializeFromString(stringobj, typeof(Resp));

                    return (Resp)respobj;

                }

            }
            catch (Exception ex)
            {
                throw Tratarerro3(ex);
            }
        }

        /// <summary>
        /// Failures that did not come from the server, seen while the device is offline, get an
        /// "Internet Disponível?" prefix.
        /// </summary>
        private Exception Tratarerro3(Exception ex)
        {
            // Only an exception with the Interno key skips the connectivity check. Any other gets
            // the prefix whenever Utils.isOnline reports false at the moment of the failure.
            if (!ErroInterno(ex) && !Utils.isOnline())
            {
                // The original exception is kept as the inner exception in both branches.
                return new Exception("Internet Disponível?" + Environment.NewLine + Utils.TraduzirErro(ex.Message), ex);
            }
            return new Exception(Utils.TraduzirErro(ex.Message), ex);
        }

        private bool ErroInterno(Exception ex)
        {
            return ex.Data.Contains("Interno");
        }

        public async Task<string> Post<Req>(String path, Req content, bool addsessaotoken = true, List<KeyValuePair<string, string>> addheader = null, ENCompress compress = ENCompress.Default)
        {
            try
            {
                using (var httpClient = CreateClient(addsessaotoken, addheader))
                {
                    var resp = await httpClient.PostAsync(GetFullPath(path), CriarContent(content, compress));
                    await TratarErrox(resp);
                    var stringobj = await resp.Content.ReadAsStringAsync();                                        
                    return stringobj;

                }
            }
            catch (Exception ex)
            {
                throw Tratarerro3(ex);
            }
        }
        /// <summary>
        /// Unlike Get and Post, Put has no addheader parameter, so only the session token can be
        /// added.
        /// </summary>
        public async Task<Resp> Put<Req, Resp>(String path, Req content, bool addsessaotoken = true, ENCompress compress = ENCompress.Default)
        {
            try
            {
                using (var httpClient = CreateClient(addsessaotoken))
                {
                    var resp = await httpClient.PutAsync(GetFullPath(path), CriarContent(content, compress));
                    await TratarErrox(resp);
                    var stringobj = await resp.Content.ReadAsStringAsync();
                    return (Resp)Utils.DeserializeFromString(stringobj, typeof(Resp));
                }

            }
            catch (Exception ex)
            {
                throw Tratarerro3(ex);
            }
        }
        public async Task Put<Req>(String path, Req content, bool addsessaotoken = true, ENCompress compress = ENCompress.Default)
        {
            try
            {
                using (var httpClient = CreateClient(addsessaotoken))
                {
                    // The response body is not read. Only the status is checked, through
                    // TratarErrox.
                    var resp = await httpClient.PutAsync(GetFullPath(path), CriarContent(content, compress));
                    await TratarErrox(resp);
                }

            }
            catch (Exception ex)
            {
                throw Tratarerro3(ex);
            }
        }

        public async Task<Resp> Delete<Resp>(String path, bool addsessaotoken = true)
        {
            try
            {
                using (var httpClient = CreateClient(addsessaotoken))
                {
                    // The typed result is deserialized from the DELETE response body, like Get.
                    var resp = await httpClient.DeleteAsync(GetFullPath(path));
                    await TratarErrox(resp);
                    var stringobj = await resp.Content.ReadAsStringAsync();
                    return (Resp)Utils.DeserializeFromString(stringobj, typeof(Resp));
                }

            }
            catch (Exception ex)
            {
                throw Tratarerro3(ex);
            }
        }
        public async Task Delete(String path, bool addsessaotoken = true)
        {
            try
            {
                using (var httpClient = CreateClient(addsessaotoken))
                {
                    var resp = await httpClient.DeleteAsync(GetFullPath(path));
                    await TratarErrox(resp);
                }

            }
            catch (Exception ex)
            {
                throw Tratarerro3(ex);
            }
        }

        /// <summary>
        /// With an empty key, returns an empty list, which is the same as adding no headers.
        /// </summary>
        public static List<KeyValuePair<string, string>> CriarHeaderAdd(string k1 = "", string v1 = "")
        {
            var l = new List<KeyValuePair<string, string>>();
            // A null k1 throws on Length. An empty one gives an empty list, so no header is added.
            if (k1.Length > 0)
            {
                l.Add(new KeyValuePair<string, string>(k1, v1));
            }
            return l;
        }

        /// <summary>
        /// The whole file is held in memory as one byte array before anything is written to disk.
        /// </summary>
        public  async Task DownloadFile(string path, string localarq, bool addsessaotoken = true)
        {
            try
            {                

                using (HttpClient httpClient = CreateClient(addsessaotoken))
                {
                    // GetByteArrayAsync throws on its own for non-success statuses, so
                    // TratarErrox's server-message handling is not used here.
                    var arraybytes  = await httpClient.GetByteArrayAsync(GetFullPath(path));
                        // Create truncates any existing file before the bytes are written.
                        using (FileStream fileOutput = File.Create(localarq))
                        {
                            fileOutput.Write(arraybytes, 0, arraybytes.Length);
                            fileOutput.Close();
                        }
                    
                }                
            }
            catch(Exception ex)
            {
                // Errors are passed on without Tratarerro3, so they get no translation and no
                // offline prefix.
                throw ex;
            }
        }


    }
    /// <summary>
    /// Adds the session token and any extra headers to every request, and accepts gzip and deflate
    /// responses.
    /// </summary>
    internal class RestClientHandler : DelegatingHandler
    {
        /// <summary>
        /// Fixed when the handler is built, and the handler is built per client, so each call
        /// chooses its own headers.
        /// </summary>
        bool addsesstk;
        List<KeyValuePair<string, string>> addhead;
        public RestClientHandler(bool addsessaotoken = true, List<KeyValuePair<string, string>> addheader = null)
        {
            addsesstk = addsessaotoken;
            addhead = addheader;
            // The inner handler decompresses gzip and deflate responses, so ReadAsStringAsync gets
            // plain text back.
            InnerHandler = new HttpClientHandler()
            {
                AutomaticDecompression = System.Net.DecompressionMethods.GZip | System.Net.DecompressionMethods.Deflate
            };
        }
        protected async override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, System.Threading.CancellationToken cancellationToken)
        {
            // The token is read from Ctx at send time, not when the client was created.
            if (addsesstk)
            {
                // Headers.Add validates the value, so a null or malformed token can throw when
                // sending.
                request.Headers.Add("SessaoToken", Contexto.Ctx.SessaoToken);
            }
            if (addhead != null)
            {
                foreach (var kp in addhead)
                {
                    // Headers.Add appends when a name repeats, and it throws for content header
                    // names such as Content-Type, which do not belong on request headers.
                    request.Headers.Add(kp.Key, kp.Value);
                }
            }

            // Passes the request to the HttpClientHandler set in the constructor, which does the
            // actual network call.
            var respx = await base.SendAsync(request, cancellationToken);
            return respx;
        }
    }


}
