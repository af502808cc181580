/*
 * Sends log entries tied to an ApostaId to the server's logaposta endpoint. When there is no
 * session, or the post throws, it writes each entry as JSON into its own file in the app's
 * personal folder instead. The constructor creates a GTimer. On each tick its callback stops the
 * timer, starts EnviarLogsPendentes on a background task and calls xStart again, so saved files
 * are retried while a session exists. A file is deleted after a successful post or when it cannot
 * be read back; a failed post leaves it for a later tick.
 */
using System;
using System.Linq;
using Android.Content;
using Android.Widget;
using Android.Graphics;
using Android.Media;
using Android.Views;
using System.Threading.Tasks;
using System.Xml;
using Newtonsoft.Json.Linq;
using BelroVan.Pcl.Dto;
using Newtonsoft.Json;
using Java.IO;
using Android.Icu.Text;


namespace com.obvovio.droid.agent
{
    public class LoggerAposta
    {
        private GTimer t;
        public LoggerAposta()
        {
            t = new GTimer("Localizacao", () => {
                t.Stop();
                var ttask = new Task(async () => {
                    await EnviarLogsPendentes();
                }
                );
                // The task is started without being awaited, so the callback restarts the timer
                // while the upload may still be running.
                ttask.Start();
                t.xStart();
            });
            t.xStart(600, false);
        }

        /// <summary>
        /// The work runs on a task that is started and not awaited, so a caller that awaits this
        /// method does not wait for the post or the file write.
        /// </summary>
        public async Task Enviar(long apostaid, string log, string nsu = "")
        {
            var t = new Task(async () => {
                var l = Utils.CriarLogApostaReq(apostaid, log, nsu);
                // A session here means a user is present and the token is neither null nor empty;
                // without one the entry goes straight to a file.
                if (Contexto.Ctx.HasUsuario && Contexto.Ctx.SessaoToken != null && Contexto.Ctx.SessaoToken != "")
                {
                    try
                    {
                        var r = await Contexto.Ctx.RestClient.Post<CriarLogApostaReq>("api/v1/root/logaposta",l);
                    }
                    catch (Exception ex)
                    {
                        Utils.Nada(ex);
                        // A post that throws leaves the entry saved locally so that
                        // EnviarLogsPendentes can send it later.
                        xSaveLogLocal(l);
                    }
                }
                else
                {
                    try
                    {
                        xSaveLogLocal(l);
                    }
                    catch (Exception ex)
                    {
                        Utils.Nada(ex);
                        xSaveLogLocal(l);
                    }
                }
            });
            t.Start();
        }
        public async Task Enviar(long apostaid, Exception exx, string log)
        {
            var t = new Task(async () => {
                // The log text, the exception message and the stack trace are joined with spaces
                // into one entry, and nsu is left empty.
                var l = Utils.CriarLogApostaReq(apostaid, log+" "+exx.Message + " "+ exx.StackTrace, "");
                if (Contexto.Ctx.HasUsuario && Contexto.Ctx.SessaoToken != null && Contexto.Ctx.SessaoToken != "")
                {
                    try
                    {
                        var r = await Contexto.Ctx.RestClient.Post<CriarLogApostaReq>("api/v1/root/logaposta",l);
                    }
                    catch (Exception ex)
                    {
                        Utils.Nada(ex);
                        xSaveLogLocal(l);
                    }
                }
                else
                {
                    try
                    {
                        xSaveLogLocal(l);
                    }
                    catch (Exception ex)
                    {
                        Utils.Nada(ex);
                        xSaveLogLocal(l);
                    }
                }
            });
            t.Start();
        }


        private void xSaveLogLocal(CriarLogApostaReq l)
        {
            try
            {
                string downloadFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                // A new Guid per entry gives each log its own file, so entries never overwrite
                // each other, and the prefix matches the pattern EnviarLogsPendentes searches for.
                string FileLoc = "criarlogapostareq_" + Guid.NewGuid().ToString() + ".txt";
                string ruralFilePath = System.IO.Path.Combine(downloadFolderPath, FileLoc);
                System.IO.File.WriteAllText(ruralFilePath, Utils.SerializeToString(l, Newtonsoft.Json.Formatting.None));
            }catch(Exception ex)
            {
                GToast.Show("Erro Salvando Log Aposta Local:"+ex.Message);
            }
        }


        public async Task EnviarLogsPendentes()
        {
            try
            {
                // Without a session nothing is sent and the files stay on disk for a later tick.
                if (!Contexto.Ctx.HasUsuario || Contexto.Ctx.SessaoToken == null || Contexto.Ctx.SessaoToken == "")
                {
                    return;
                }
                string downloadFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                var files = System.IO.Directory.GetFiles(downloadFolderPath, "criarlogapostareq_*.txt");
                foreach (var arq in files.ToArray())
                {
                    bool deletar = false;
                    CriarLogApostaReq l = null;
                    try
                    {
                        l = Utils.DeserializeFromString<CriarLogApostaReq>(System.IO.File.ReadAllText(arq));
                    
                    }catch(Exception ex)
                    {
                        GToast.Show("Erro Env Logs Aposta Pendentes Des " + ex.Message);
                        // A file that cannot be read or parsed is deleted so it is not tried again
                        // on every tick.
                        deletar = true;
                    };
                    if (l != null)
                    {
                        try
                        {
                            // The suffix marks the entry as one that was stored while offline.
                            l.Log = l.Log + " (logado em off)";
                            var r = await Contexto.Ctx.RestClient.Post<CriarLogApostaReq, string>("api/v1/root/logaposta", l);
                            // Reached only if the post returns without throwing, so a failed post
                            // leaves deletar false and keeps the file.
                            deletar = true;
                        }
                        catch (Exception exx)
                        {
                            Utils.Nada(exx);
                        }
                    }
                    if (deletar)
                    {
                        System.IO.File.Delete(arq);
                    }
                }
            }
            catch (Exception ex)
            {
                // Any error outside a single file, such as listing the folder or deleting a file,
                // stops the loop and is shown as a toast.
                GToast.Show("Erro Env Logs Aposta Pendentes " + ex.Message);
            }
        }
    }
}
