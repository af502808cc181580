/*
 * Sends log entries to the server's log endpoint while a user session with a non-empty token
 * exists, and otherwise, or when the post fails, writes each entry to its own file in the personal
 * folder. The constructor starts a ten-minute timer whose ticks stop it, launch
 * EnviarLogsPendentes on a background task and restart it, so stored entries are retried later.
 * Both Enviarx overloads only start a task and return, so callers never wait for delivery.
 */
using BelroVan.Pcl.Dto;
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

namespace com.obvovio.droid.agent
{
    public class Logger
    {
        GTimer t;
        public Logger()
        {
            // The timer is restarted right after the task is started, not when it finishes, so a
            // slow upload can overlap the next tick.
            t = new GTimer("Localizacao", async () =>
            {
                t.Stop();
                Task tx = new Task(async () =>
                {                          
                    await EnviarLogsPendentes();
                });
                tx.Start();
                t.xStart();
            });
            // 60 * 10 = 600 seconds, which is one retry pass every ten minutes.
            t.xStart(60 * 10);
        }
        
        
        /// <summary>
        /// The returned Task is already complete once the work starts. The inner async lambda's
        /// Task covers only the part up to its first await, so post errors are handled inside the
        /// lambda and never reach the caller.
        /// </summary>
        public async Task Enviarx(string log, string tag="")
        {
            Task t = new Task(async () =>
            {
                var req = Utils.CriarLogReq(log, tag);
                if (Contexto.Ctx.HasUsuario && Contexto.Ctx.SessaoToken != null && Contexto.Ctx.SessaoToken!="")
                {
                    try
                    {
                        var logresp = await Contexto.Ctx.RestClient.Post<CriarLogReq>("api/v1/root/log", req);
                    }catch(Exception ex54)
                    {
                        Utils.Nada(ex54);
                        xSaveLogLocal(req);
                    }
                    
                }
                else
                {                    
                    try
                    {
                        xSaveLogLocal(req);
                    }catch(Exception ex4)
                    {
                        Utils.Nada(ex4);
                        xSaveLogLocal(req);
                    }
                }
            });
            t.Start();
        }
        /// <summary>
        /// Same flow as the overload above, with the exception details attached through
        /// Utils.CriarErro.
        /// </summary>
        public async Task Enviarx(Exception exx, string log, string tag="")
        {
            Task t = new Task(async () =>
            {
                var req = Utils.CriarLogReq(log, tag, null, Utils.CriarErro(exx));
                if (Contexto.Ctx.HasUsuario && Contexto.Ctx.SessaoToken != null && Contexto.Ctx.SessaoToken != "")
                {
                    try
                    {
                        var logresp = await Contexto.Ctx.RestClient.Post<CriarLogReq>("api/v1/root/log", req);
                    }
                    catch (Exception ex54)
                    {
                        Utils.Nada(ex54);
                        xSaveLogLocal(req);
                    }

                }
                else
                {
                    try
                    {
                        xSaveLogLocal(req);

                    }
                    catch (Exception ex4)
                    {
                        Utils.Nada(ex4);
                        xSaveLogLocal(req);
                    }
                }
            });
            t.Start();
        }
        /// <summary>
        /// A new GUID is used for each file name, so entries never overwrite each other; a write
        /// failure is only reported in a toast.
        /// </summary>
        private void xSaveLogLocal(CriarLogReq l)
        {
            try
            {
                string folder = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                string arq = "criarlogreq_"+ Guid.NewGuid().ToString() + ".txt";
                string filepath = Path.Combine(folder, arq);
                File.WriteAllText(filepath, Utils.SerializeToString(l));
            }
            catch (Exception ex)
            {
                GToast.Show("Erro Salvando Log Local:" + ex.Message, true);
            }

        }


        /// <summary>
        /// Returns at once when there is no session. Each stored entry gets " (logado em off)"
        /// appended to its text and is posted again; its file is deleted after a successful post,
        /// or at once if it cannot be read.
        /// </summary>
        public async Task EnviarLogsPendentes()
        {
            try
            {
                
                if (!(Contexto.Ctx.HasUsuario && Contexto.Ctx.SessaoToken != null && Contexto.Ctx.SessaoToken != ""))
                {
                    return;
                }
           
                string folder = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                // This pattern matches the names produced by xSaveLogLocal.
                var arqs = Directory.GetFiles(folder, "criarlogreq_*.txt").ToArray();
                foreach (var arq in arqs)
                {
                    bool deletar = false;
                    CriarLogReq l = null;
                    try
                    {
                        l = Utils.DeserializeFromString<CriarLogReq>(File.ReadAllText(arq));
                    }
                    catch (Exception exx)
                    {
                        GToast.Show("Erro Env Logs Pendentes Des " + exx.Message, true);
                        // An unreadable file is deleted so it is not retried on every tick.
                        deletar = true;
                    }
                    if (l != null)
                    {
                        try
                        {
                            l.Log = l.Log + " (logado em off)";
                            var logresp = await Contexto.Ctx.RestClient.Post<CriarLogReq, string>("api/v1/root/log", l);
                            deletar = true;
                        }
                        catch (Exception ex54)
                        {
                            // The file is kept, so the entry is sent again on the next tick.
                            Utils.Nada(ex54);                            
                        }
                    }
                    if (deletar)
                    {
                        File.Delete(arq);
                    }
                }

            }catch(Exception ex)
            {
                GToast.Show("Erro Env Logs Pendentes " + ex.Message, true);
            }
            
        }

    }
}
