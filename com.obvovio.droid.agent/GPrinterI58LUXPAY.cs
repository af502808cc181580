/*
 * Prints a prepared text script on the I58LUXPAY Bluetooth printer. Imprimir opens the socket if
 * needed, wraps the script with GetLF output for the resolved start and end values, writes it in
 * chunks and then closes. On failure it either offers a retry dialog or throws a message meant for
 * the user.
 */
using System.Text;
using BelroVan.Pcl.Dto;
using System.Threading.Tasks;
using System;


namespace com.obvovio.droid.agent
{
    public class GPrinterI58LUXPAY : GPrinterBlueTooth
    {
        public GPrinterI58LUXPAY(string pnome)
            : base(pnome, Impressora.ENModelo.I58LUXPAY, 0, 2)
        {
        }

        public override async Task Imprimir(string gsa, bool canretry, bool reimpressao = false, int corteinicio = -1, int cortefinal = -1)
        {
            // Progress marker: the letter reached is appended to the retry dialog's error text,
            // showing whether the failure came before or after opening.
            var x = "a";

            try
            {
                x = "b";
                if (btsk == null || !btsk.IsConnected)
                {
                    x = "c";
                    await Open();
                }

                x = "e";

                var qlflinicio = ResolveCorteInicio(corteinicio);
                var qlflfinal = ResolveCorteFinal(cortefinal);

                var gs = GetLF(qlflinicio) + gsa + GetLF(qlflfinal);

                var totalbytes = 0;
                // Tabs split the script into blocks (GSlipBlueTooth.FLUSH emits a tab), and each
                // block is written and flushed on its own. The tabs themselves are never sent.
                foreach (var g1 in gs.Split('\t'))
                {
                    var c = 0;
                    var b = "";
                    // Every piece gets "\n" appended, including the last, so each block gains one
                    // trailing line feed: "A\nB" is sent as "A\nB\n", and "A\n" as "A\n\n".
                    foreach (var g in g1.Split('\n'))
                    {
                        c += 1;
                        totalbytes += 1;
                        b += g + "\n";
                        // Blocks longer than 50000 lines go out in 50000-line writes; whatever
                        // remains is written after the loop.
                        if (c == 50000)
                        {
                            var bts = Encoding.UTF8.GetBytes(b);
                            await btsk.OutputStream.WriteAsync(bts, 0, bts.Length);
                            await btsk.OutputStream.FlushAsync();
                            c = 0;
                            b = "";
                        }
                    }
                    if (b != "")
                    {
                        var bts = Encoding.UTF8.GetBytes(b);
                        await btsk.OutputStream.WriteAsync(bts, 0, bts.Length);
                        await btsk.OutputStream.FlushAsync();
                    }
                }

                Close();

            }
            catch (Exception ex)
            {
                Close();

                // Repetir reruns the whole job with reimpressao set to true and the same cut
                // values; Desistir does nothing.
                if (canretry)
                {
                    GDialog.ShowOptions("Erro Imprimindo (03) " + x, "Imprimindo", "Repetir", async () =>
                    {
                        await Imprimir(gsa, canretry, true, corteinicio, cortefinal);
                    }, "Desistir", () =>
                    {
                        
                    });
                }
                else
                {
                    throw new Exception("Erro imprimindo(04).\nVerificar se a impressora está ligada com bobina.\nCaso esteja ligada e o erro persistir, verificar o pareamento bluetooth do tablet com a impressora.");
                }
            }
        }
    }
}
