/*
 * Picks, caches and drives receipt printers reached over Bluetooth or USB on Android.
 * GPrinter.Criar turns a device name into a model through LoadModelo. LoadModelo takes the name
 * passed in or the app's configured one, prefers a model stored under the hashed name, and
 * otherwise matches substrings of the name; Criar then returns the instance cached for that model.
 * Each model subclass only fixes how many blank lines go before and after a print, while the
 * Bluetooth and USB bases do the transport. When a print fails and retry is allowed, the user gets
 * a dialog that reprints with a reprint banner instead of an exception.
 */
namespace com.obvovio.droid.agent
{
    using static BelroVan.Pcl.Dto.Impressora;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;
    using System.Threading;
    using System.Threading.Tasks;

    public abstract class GPrinter
    {
        /// <summary>
        /// One cached instance per model, filled and replaced by Criar. Each holds the device name
        /// it was built for, so Criar can tell when a different device of the same model is asked
        /// for.
        /// </summary>
        private static GPrinterIDesconhecida PrinterIDesconhecida = null;

        private static GPrinterIDPP350 PrinterIDPP350 = null;

        private static GPrinterIRPP300BU PrinterIRPP300BU = null;

        private static GPrinterIPOS8001DD PrinterIPOS8001DD = null;

        private static GPrinterIPOS8001DD2 PrinterIPOS8001DD2 = null;
        private static GPrinterIMTP3 PrinterIMTP3 = null;
        private static GPrinterIABCT PrinterIABCT = null;


        private static GPrinterI58MMA Printer58MMA = null;

        private static GPrinterI58Gertec Printer58Gertec = null;

        private static GPrinterI58LUXPAY Printer58LuxPay = null;
        private static GPrinterIsunmi PrinterSunmi = null;
        /// <summary>
        /// Device name as listed by GetDevices. Criar compares it to decide whether a cached
        /// instance can be reused.
        /// </summary>
        protected String pname;
        protected ENModelo Modelo;
        /// <summary>
        /// Default counts of LF lines added before and after each print. They apply when the caller
        /// passes -1, through ResolveCorteInicio and ResolveCorteFinal.
        /// </summary>
        protected int LinhasCorteIniLoccio;
        protected int LinhasCorteFinal;


        /// <summary>
        /// Passing -1 for corteinicio or cortefinal keeps the model's default padding. With
        /// canretry true, a failure opens a retry dialog instead of throwing; reimpressao adds the
        /// reprint banner.
        /// </summary>
        public abstract Task Imprimir(String script, Boolean canretry = true, Boolean reimpressao = false, int corteinicio = -1, int cortefinal = -1);
        public abstract Task TesteImpressaoz();
        public abstract Task TesteConexaoz();

        /// <summary>
        /// Stores the model under "imp_" plus the MD5 hash of the device name, so each device name
        /// keeps its own choice. The enum is saved as Int16, and LoadModelo reads it back.
        /// </summary>
        public static void SaveModelo(String nome, ENModelo modelo)
        {
            Contexto.Ctx.ConfigApp.Save("imp_" + Utils.GerarMD5Hash(nome), Convert.ToInt16(modelo));
        }

        /// <summary>
        /// An empty name means the app's configured printer. A stored model wins when it is
        /// anything but IDesconhecida; otherwise the name is matched, uppercased, against fixed
        /// substrings in order, and IDesconhecida is returned when none matches.
        /// </summary>
        public static ENModelo LoadModelo(String nome = "")
        {

            if (nome == "")
            {
                if (Contexto.Ctx.Impressora == "")
                {
                    // && binds tighter than ||, so this reads HasSupervisor || (HasAgente &&
                    // SlipImpressora). When none of these hold, an empty name is passed on and the
                    // lookup goes ahead.
                    if (Contexto.Ctx.HasSupervisor || Contexto.Ctx.HasAgente && Contexto.Ctx.PadraoAgenteLogado.SlipImpressora)
                    {
                        throw new Exception("Impressora não configurada no aplicativo.\n" +
                            "Verifique no menu principal na opção de impressoras se esta devidamente configurada.\n" +
                            "Caso não esteja configurado, selecione o modelo de impressora corretamente(1).");
                    }
                }
                nome = Contexto.Ctx.Impressora;
            }
            ENModelo ret = (ENModelo)Contexto.Ctx.ConfigApp.Load("imp_" + Utils.GerarMD5Hash(nome), Convert.ToInt16(ENModelo.IDesconhecida));
            if (ret == ENModelo.IDesconhecida)
            {
                // Order matters because the first match wins. For example, "Bluetooth Printer
                // B121" contains "BLUETOOTH PRINTER", so it becomes IPOS8001DD and never reaches
                // the B121 test.
                if (nome.ToUpper().IndexOf("DPP-350") >= 0)
                {
                    return ENModelo.IDPP350;
                }
                else if (nome.ToUpper().IndexOf("RPP300") >= 0)
                {
                    return ENModelo.IRPP300BU;
                }
                else if (nome.ToUpper().IndexOf("BLUETOOTH PRINTER") >= 0)
                {
                    return ENModelo.IPOS8001DD;
                }
                else if (nome.ToUpper().IndexOf("MTP-3") >= 0)
                {
                    return ENModelo.IMTP3;
                }
                else if (nome.ToUpper().IndexOf("USB:GENERIC-") >= 0)
                {
                    return ENModelo.IUsbGenerica;
                }
                else if (nome.ToUpper().IndexOf("VIRTUAL") >= 0)
                {
                    return ENModelo.IABCT;
                }
                else
                if (nome.ToUpper().IndexOf("B121") >= 0)
                {
                    return ENModelo.IPOS8001DD2;
                }
                else if (nome.ToUpper().IndexOf("PRINTER_") >= 0)
                {
                    return ENModelo.IPOS8001DD2;
                }
            }
            return ret;
        }
        /// <summary>
        /// Merges paired Bluetooth printer names with USB device names for selection. A Bluetooth
        /// error is kept and rethrown only when the combined list is empty, and every error is
        /// rethrown with an "Erro Rel Imp:" prefix.
        /// </summary>
        public static List<String> GetDevices()
        {
            try
            {
                List<String> ret = new List<String>();
                // Bluetooth devices are listed first. If Bluetooth is missing or disabled, its
                // error is only raised when no USB device is found either.
                Exception erroBt = null;
                try
                {
                    ret.AddRange(GPrinterBlueTooth.xGetDevices());
                }
                catch (Exception ebt)
                {
                    erroBt = ebt;
                }
                ret.AddRange(GPrinterUsb.xGetDevices());
                if (erroBt != null && ret.Count == 0)
                {
                    throw erroBt;
                }
                return ret;
            }
            catch (Exception e)
            {
                throw new Exception("Erro Rel Imp:" + e.Message);
            }
        }

        /// <summary>
        /// Returns the printer object for a name. When the name is empty, this check and the
        /// different one in LoadModelo both apply before any instance is built.
        /// </summary>
        public static GPrinter Criar(String pnome = "")
        {

            if (pnome == "")
            {
                if (Contexto.Ctx.Impressora == "")
                {
                    // This uses HasUsuario, while LoadModelo checks HasSupervisor or HasAgente. An
                    // empty configured name can therefore pass here and still be rejected by
                    // LoadModelo.
                    if (Contexto.Ctx.HasUsuario && Contexto.Ctx.PadraoAgenteLogado.SlipImpressora)
                    {
                        throw new Exception("Impressora não configurada no aplicativo.\n" +
                            "Verifique no menu principal na opção de impressoras se esta devidamente configurada.\n" +
                            "Caso não esteja configurado, selecione o modelo de impressora corretamente(2).");
                    }
                }
                pnome = Contexto.Ctx.Impressora;
            }

            // The model comes from a saved choice, or failing that from the device name. Each
            // model keeps one cached instance per process, replaced when a later call names a
            // different device of the same model.
            // Only GGenerico gets a new instance on every call.
            switch (LoadModelo(pnome))
            {
                case ENModelo.IDesconhecida:
                    if (PrinterIDesconhecida == null || PrinterIDesconhecida.pname != pnome)
                    {
                        // The Bluetooth constructors look up the paired device by name and throw
                        // if it is not found. When that happens the field keeps its previous value,
                        // and the next call tries again.
                        PrinterIDesconhecida = new GPrinterIDesconhecida(pnome);
                    }
                    return PrinterIDesconhecida;
                case ENModelo.IDPP350:
                    if (PrinterIDPP350 == null || PrinterIDPP350.pname != pnome)
                    {
                        PrinterIDPP350 = new GPrinterIDPP350(pnome);
                    }
                    return PrinterIDPP350;
                case ENModelo.IRPP300BU:
                    if (PrinterIRPP300BU == null || PrinterIRPP300BU.pname != pnome)
                    {
                        PrinterIRPP300BU = new GPrinterIRPP300BU(pnome);
                    }
                    return PrinterIRPP300BU;
                case ENModelo.IPOS8001DD:
                    if (PrinterIPOS8001DD == null || PrinterIPOS8001DD.pname != pnome)
                    {
                        PrinterIPOS8001DD = new GPrinterIPOS8001DD(pnome);
                    }
                    return PrinterIPOS8001DD;
                case ENModelo.IPOS8001DD2:
                    if (PrinterIPOS8001DD2 == null || PrinterIPOS8001DD2.pname != pnome)
                    {
                        PrinterIPOS8001DD2 = new GPrinterIPOS8001DD2(pnome);
                    }
                    return PrinterIPOS8001DD2;

                case ENModelo.IMTP3:
                    if (PrinterIMTP3 == null || PrinterIMTP3.pname != pnome)
                    {
                        PrinterIMTP3 = new GPrinterIMTP3(pnome);
                    }
                    return PrinterIMTP3;

                case ENModelo.I58MMA:
                    if (Printer58MMA == null || Printer58MMA.pname != pnome)
                    {
                        Printer58MMA = new GPrinterI58MMA(pnome);
                    }
                    return Printer58MMA;
                case ENModelo.I58Gertec:
                    if (Printer58Gertec == null || Printer58Gertec.pname != pnome)
                    {
                        Printer58Gertec = new GPrinterI58Gertec(pnome);
                    }
                    return Printer58Gertec;
                case ENModelo.I58LUXPAY:
                    if (Printer58LuxPay == null || Printer58LuxPay.pname != pnome)
                    {
                        Printer58LuxPay = new GPrinterI58LUXPAY(pnome);
                    }
                    return Printer58LuxPay;
                case ENModelo.IUsbGenerica:
                    // Unlike every other model, the generic USB printer is not cached. Its
                    // constructor touches no device, so a new instance costs nothing.
                    return new GPrinterIUSBGenerica(pnome);
                case ENModelo.IABCT:
                    if (PrinterIABCT == null || PrinterIABCT.pname != pnome)
                    {
                        PrinterIABCT = new GPrinterIABCT(pnome);
                    }
                    return PrinterIABCT;
                case ENModelo.ISUNMI:
                    if (PrinterSunmi == null || PrinterSunmi.pname != pnome)
                    {
                        PrinterSunmi = new GPrinterIsunmi(pnome);
                    }
                    return PrinterSunmi;
                // Reached for any enum value not listed above. For example, a model stored by
                // SaveModelo that Criar has no case for ends up here.
                default:
                    throw new Exception("GPrinter Mod Desc:" + pnome);
            }
        }
        /// <summary>
        /// Called only by the transport bases. The Bluetooth base then resolves the paired device,
        /// and the USB base does nothing more.
        /// </summary>
        protected GPrinter(String name, ENModelo modelo, int linhasIniLoc, int linhasfin)
        {
            pname = name;
            Modelo = modelo;
            LinhasCorteIniLoccio = linhasIniLoc;
            LinhasCorteFinal = linhasfin;
        }
        /// <summary>
        /// Convenience overload that prints a GSlip's script. Because canretry defaults to true
        /// here, print failures show the retry dialog and do not throw to the caller.
        /// </summary>
        public async Task Imprimir(GSlip g, Boolean canretry = true, Boolean reimpressao = false, int corteinicio = -1, int cortefinal = -1)
        {
            await Imprimir(g.GetScript(), canretry, reimpressao, corteinicio, cortefinal);
        }
        /// <summary>
        /// -1 is the only sentinel; 0 or any other value is used as given. For example,
        /// ResolveCorteInicio(-1) on any model shown returns 0.
        /// </summary>
        public int ResolveCorteInicio(int q)
        {
            if (q == -1)
            {
                q = LinhasCorteIniLoccio;
            }
            return q;
        }
        public int ResolveCorteFinal(int q)
        {
            if (q == -1)
            {
                q = LinhasCorteFinal;
            }
            return q;
        }
    }

    // IMPRESSORAS BLUETOOTH
    public class GPrinterIDesconhecida : GPrinterBlueTooth
    {
        /// <summary>
        /// Fallback model for unrecognised names: no lines before and two after. Like every
        /// Bluetooth model, construction throws if no paired device has this name.
        /// </summary>
        public GPrinterIDesconhecida(String pnome) : base(pnome, ENModelo.IDesconhecida, 0, 2)
        {
        }
    }
    public class GPrinterIDPP350 : GPrinterBlueTooth
    {
        /// <summary>
        /// DPP-350 names get three trailing lines instead of two.
        /// </summary>
        public GPrinterIDPP350(String pnome) : base(pnome, ENModelo.IDPP350, 0, 3)
        {
        }
    }
    public class GPrinterIRPP300BU : GPrinterBlueTooth
    {
        public GPrinterIRPP300BU(String pnome) : base(pnome, ENModelo.IRPP300BU, 0, 2)
        {
        }
    }
    public class GPrinterIPOS8001DD : GPrinterBlueTooth
    {
        public GPrinterIPOS8001DD(String pnome) : base(pnome, ENModelo.IPOS8001DD, 0, 2)
        {
        }
    }

    public class GPrinterIPOS8001DD2 : GPrinterBlueTooth
    {
        public GPrinterIPOS8001DD2(String pnome) : base(pnome, ENModelo.IPOS8001DD2, 0, 2)
        {
        }
    }

    public class GPrinterIABCT : GPrinterBlueTooth
    {
        public GPrinterIABCT(String pnome) : base(pnome, ENModelo.IABCT, 0, 2)
        {
        }
    }
    public class GPrinterIMTP3 : GPrinterBlueTooth
    {
        public GPrinterIMTP3(String pnome) : base(pnome, ENModelo.IMTP3, 0, 2)
        {
        }
    }

    // IMPRESSORAS USB
    public abstract class GPrinterUsb : GPrinter
    {
        /// <summary>
        /// Adds nothing to the base constructor. USB devices are only looked up at print or test
        /// time, by rebuilding their names from the UsbManager list.
        /// </summary>
        protected GPrinterUsb(String name, ENModelo modelo, int linhasIniLoc, int linhasfin) : base(name, modelo, linhasIniLoc, linhasfin)
        {

        }
        /// <summary>
        /// Lists every attached USB device, not only printers, as
        /// "Usb:Generic-&lt;ProductId&gt;/&lt;VendorId&gt;". For example, product 8211 and vendor
        /// 1155 give "Usb:Generic-8211/1155". An empty list is returned when nothing is attached.
        /// </summary>
        public static List<String> xGetDevices()
        {
            try
            {
                List<String> listaretorno = new List<String>();
                Android.Content.Context context = Android.App.Application.Context;
                Android.Hardware.Usb.UsbManager usbManager = (Android.Hardware.Usb.UsbManager)context.GetSystemService(Android.Content.Context.UsbService);
                if (usbManager.DeviceList.Count != 0)
                {
                    foreach (Android.Hardware.Usb.UsbDevice d in usbManager.DeviceList.Values)
                    {
                        listaretorno.Add("Usb:Generic-" + d.ProductId.ToString() + "/" + d.VendorId.ToString());
                    }
                }
                return listaretorno;
            }
            catch (Exception e)
            {
                throw new Exception("Erro Rel Imp:" + e.Message);
            }
        }

        /// <summary>
        /// Authorize runs first. A missing permission triggers the system request and an exception,
        /// which the catch replaces with the generic unavailable message. After granting access the
        /// user must run the test again. Print errors themselves go to the retry dialog because of
        /// the GSlip overload's canretry default.
        /// </summary>
        public override async Task TesteImpressaoz()
        {
            try
            {
                Authorize();
                GSlip g = GSlip.Criar(pname);
                g.Add(FONT_DEFAULT() + "TESTE DE IMPRESSORA ");
                g.Add(FONT_DEFAULT() + "Nome: " + pname);
                g.Add(FONT_DEFAULT() + "Modelo: " + Modelo.ToString());
                g.AddFonts();
                await Imprimir(g);
            }
            catch (Exception e)
            {
                Utils.Nada(e);
                throw new Exception("Impressora indisponível. Verificar se a impressora está ligada com bobina. Caso esteja ligada e o erro persistir, verificar o pareamento bluetooth do tablet com a impressora.");
            }
        }
        /// <summary>
        /// Builds q copies of LF. q of 0 or below gives an empty string.
        /// </summary>
        public String GetLF(int q = 1)
        {
            int i = 0;
            String s = "";
            while (q > i)
            {
                s = s + LF;
                i++;
            }
            return s;
        }
        private static String LF = b2s(new byte[] { 10 });
        private static String b2s(byte[] b)
        {
            return System.Text.Encoding.UTF8.GetString(b);
        }
        /// <summary>
        /// Fixed control prefix written before the test lines and the reprint banner.
        /// </summary>
        public String FONT_DEFAULT()
        {
            return b2s(new byte[] { 27, 33, 0 });
        }
        /// <summary>
        /// Pads the script with leading and trailing LF lines, appends the reprint banner at the
        /// end when asked, and sends everything as one UTF-8 buffer. For example, a generic USB
        /// model with defaults turns "ABC" into "ABC" plus two LFs.
        /// </summary>
        public override async Task Imprimir(String gs, Boolean canretry, Boolean reimpressao = false, int corteinicio = -1, int cortefinal = -1)
        {
            try
            {
                int cinicio = ResolveCorteInicio(corteinicio);
                int cfinal = ResolveCorteFinal(cortefinal);
                gs = GetLF(cinicio) + gs + GetLF(cfinal);
                if (reimpressao)
                {
                    gs = gs + FONT_DEFAULT() + "*REIMPRESSAO     REIMPRESSAO     REIMPRESSAO*" + LF;
                }
                await ConnectAndSend(Encoding.UTF8.GetBytes(gs));
                GToast.Show("i3 " + gs);
            }
            catch (Exception e)
            {
                GToast.Show("i4 " + e.Message);
                if (canretry)
                {
                    // The retry prints the text built above again with reimpressao true, so the
                    // reprint banner is added. Dismissing the dialog ends the call without an
                    // exception.
                    GDialog.ShowOptions("Erro Imprimindo", "Imprimindo", "Repetir", async () => { await Imprimir(gs, canretry, true, corteinicio, cortefinal); }, "Desistir", () => { });
                }
                else
                {
                    throw new Exception("Impressora indisponível. Verificar se a impressora está ligada com bobina. Caso esteja ligada e o erro persistir, verificar o pareamento bluetooth do tablet com a impressora.");
                }
            }
        }
        /// <summary>
        /// Finds the USB device whose rebuilt name equals pname. If the app lacks permission, it
        /// asks Android for it through a broadcast intent and throws, so the caller has to repeat
        /// the operation after the user answers.
        /// </summary>
        private void Authorize()
        {
            Android.Hardware.Usb.UsbManager usbManager = (Android.Hardware.Usb.UsbManager)Contexto.MainActivity.GetSystemService(Android.Content.Context.UsbService);
            if (usbManager.DeviceList.Count == 0)
            {
                throw new Exception("Nenhum Dispositivo Localizado");
            }
            // FirstOrDefault on the device dictionary yields a default pair with a null Value when
            // no name matches. That is why the next check tests Value, not the pair.
            var impr = usbManager.DeviceList.FirstOrDefault(item => "Usb:Generic-" + item.Value.ProductId.ToString() + "/" + item.Value.VendorId.ToString() == pname);
            if (impr.Value == null)
            {
                throw new Exception("Dispositivo Não Localizado:" + pname);
            }
            String deviceName = impr.Key;
            Android.Hardware.Usb.UsbDevice device = impr.Value;
            if (!(usbManager.HasPermission(device)))
            {
                Android.App.PendingIntent mPermissionIntent = Android.App.PendingIntent.GetBroadcast(Contexto.MainActivity, 0, new Android.Content.Intent("br.com.com.obvovio.droid.agent.USB_PERMISSION"), 0);
                usbManager.RequestPermission(device, mPermissionIntent);
                throw new Exception("Autorize o Acesso ao Dispositivo e Refaça o Teste de Impressão");
            }
        }
        /// <summary>
        /// Sends raw bytes to the USB device named by pname, using interface 0 and its endpoint 0.
        /// It does not request permission; that happens only in Authorize, so a device never tested
        /// first fails here. The toasts show how far the steps got.
        /// </summary>
        public async Task ConnectAndSend(byte[] bytesToPrint)
        {
            GToast.Show("1");
            String err = "";
            Android.Hardware.Usb.UsbManager usbManager = (Android.Hardware.Usb.UsbManager)Contexto.MainActivity.GetSystemService(Android.Content.Context.UsbService);
            GToast.Show("2");
            if (usbManager.DeviceList.Count == 0)
            {
                throw new Exception("Nenhum Dispositivo Localizado");
            }
            var impr = usbManager.DeviceList.FirstOrDefault(item => "Usb:Generic-" + item.Value.ProductId.ToString() + "/" + item.Value.VendorId.ToString() == pname);
            if (impr.Value == null)
            {
                throw new Exception("Dispositivo Não Localizado:" + pname);
            }
            GToast.Show("3");
            String deviceName = impr.Key;
            Android.Hardware.Usb.UsbDevice device = impr.Value;
            if (!(usbManager.HasPermission(device)))
            {
                throw new Exception("Autorize o Acesso ao USb Usando a Tela de Seleção de Impressora, opção Teste de Impressão");
            }
            GToast.Show("4");
            Android.Hardware.Usb.UsbDeviceConnection deviceConnection = null;
            // Any failure inside is only recorded, so the connection is closed in finally before
            // the error is rethrown below together with the device name.
            try
            {
                deviceConnection = usbManager.OpenDevice(device);
                GToast.Show("5");
                Android.Hardware.Usb.UsbInterface lnterface = device.GetInterface(0);
                GToast.Show("6");
                if (!deviceConnection.ClaimInterface(lnterface, true))
                {
                    throw new Exception("Interface USB indisponível");
                }
                Android.Hardware.Usb.UsbEndpoint endpoint = lnterface.GetEndpoint(0);
                GToast.Show("7");
                Android.Hardware.Usb.UsbDeviceConnection connection = usbManager.OpenDevice(device);
                GToast.Show("8");
                int enviados = await deviceConnection.BulkTransferAsync(endpoint, bytesToPrint, bytesToPrint.Length, 0);
                // A negative result from the bulk transfer is the failure signal, and it is turned
                // into an exception.
                if (enviados < 0)
                {
                    throw new Exception("Falha na transferência USB");
                }
                GToast.Show("9");
            }
            catch (Exception e)
            {
                GToast.Show("66" + e.Message);
                err = e.Message;
            }
            finally
            {
                GToast.Show("77");
                if (deviceConnection != null) deviceConnection.Close();
            }
            if (err != "")
            {
                throw new Exception("erro Imprimimindo em " + pname + " " + err);
            }
        }
        /// <summary>
        /// Authorizes, then sends a single LF byte as a connection check. Any failure, including a
        /// permission request, is reported only as "Falha Na Impressora".
        /// </summary>
        public override async Task TesteConexaoz()
        {
            try
            {
                GToast.Show("a"); Authorize(); GToast.Show("b");
                await ConnectAndSend(new Byte[] { 10 }); GToast.Show("c");
            }
            catch (Exception e)
            {
                GToast.Show("d");
                Utils.Nada(e);
                throw new Exception("Falha Na Impressora");
            }
        }
    }
    public class GPrinterIUSBGenerica : GPrinterUsb
    {
        /// <summary>
        /// Generic USB model: no lines before and two after. Criar builds a new one on each call.
        /// </summary>
        public GPrinterIUSBGenerica(String pnome) : base(pnome, ENModelo.IUsbGenerica, 0, 2)
        {
        }

    }

    public class GPrinterI58MMA : GPrinterBlueTooth
    {
        /// <summary>
        /// This model and Sunmi use four trailing lines, and Gertec uses six, for extra paper feed
        /// after a print.
        /// </summary>
        public GPrinterI58MMA(String pnome) : base(pnome, ENModelo.I58MMA, 0, 4)
        {
        }

    }
    public class GPrinterIsunmi : GPrinterBlueTooth
    {
        public GPrinterIsunmi(String pnome) : base(pnome, ENModelo.ISUNMI, 0, 4)
        {
        }
    }
    public class GPrinterI58Gertec : GPrinterBlueTooth
    {
        public GPrinterI58Gertec(String pnome) : base(pnome, ENModelo.I58Gertec, 0, 6)
        {
        }
    }

    /// <summary>
    /// Base for Bluetooth printers. The paired device is resolved once when the object is built.
    /// The socket btsk is shared by Open, Imprimir, TesteConexaoz and Close: Imprimir closes it
    /// after every print, and a successful TesteConexaoz leaves it open for the next print.
    /// </summary>
    public abstract class GPrinterBlueTooth : GPrinter
    {
        //Classe Abstrata Usa Imressoras Bluetooth
        protected Android.Bluetooth.BluetoothDevice pdev;
        protected Android.Bluetooth.BluetoothSocket btsk;

        /// <summary>
        /// Returns the names of paired (bonded) devices only, not nearby unpaired ones. These names
        /// become pname and are matched later by GetDevice.
        /// </summary>
        public static List<String> xGetDevices()
        {
            try
            {
                Android.Bluetooth.BluetoothAdapter ba = Android.Bluetooth.BluetoothAdapter.DefaultAdapter;
                if (ba == null)
                {
                    throw new Exception("Adaptador Bluetooth Não Encontrado.");
                }
                if (!(ba.IsEnabled))
                {
                    throw new Exception("Bluetooth Desabilitado.\nVerificar Configurações do Tablet.");
                }
                List<String> l = new List<string>();
                foreach (Android.Bluetooth.BluetoothDevice dt in ba.BondedDevices)
                {
                    l.Add(dt.Name);
                }
                return l;
            }
            catch (Exception e)
            {
                throw new Exception(Utils.TraduzirErro("Erro Buscando Impressoras Impressoras.\n" + e.Message));
            }

        }
        /// <summary>
        /// Matches the paired device by name, ignoring case, and returns the first match. It throws
        /// when the adapter is missing or off, or when no paired device has that name.
        /// </summary>
        private static Android.Bluetooth.BluetoothDevice GetDevice(String pnome)
        {

            Android.Bluetooth.BluetoothAdapter ba = Android.Bluetooth.BluetoothAdapter.DefaultAdapter;
            if (ba == null)
            {
                throw new Exception("Adaptador Bluetooth Não Encontrado.\nVerificar Configurações do Tablet.");
            }
            if (!(ba.IsEnabled))
            {
                throw new Exception("Bluetooth Desabilitado.\nVerificar Configurações do Tablet.");
            }
            foreach (Android.Bluetooth.BluetoothDevice dt in ba.BondedDevices)
            {
                if (dt.Name.ToLower() == pnome.ToLower())
                {
                    return dt;
                }
            }
            throw new Exception("Impressora " + pnome + " Não Localizada");
        }
        protected GPrinterBlueTooth(String name, ENModelo modelo, int linhasIniLoc, int linhasfin) : base(name, modelo, linhasIniLoc, linhasfin)
        {
            pdev = GetDevice(name);
        }
        /// <summary>
        /// Creates a new RFCOMM socket and connects, with up to two attempts. After a first failure
        /// it toasts, closes the half-open socket and waits 200 ms before trying again; a second
        /// failure throws. Thread.Sleep blocks the calling thread for each pause.
        /// </summary>
        protected async Task Open()
        {
            int vez = 1;
            while (true)
            {
                try
                {
                    Java.Util.UUID uuid = Java.Util.UUID.FromString("00001101-0000-1000-8000-00805F9B34FB");
                    btsk = pdev.CreateRfcommSocketToServiceRecord(uuid);
                    Thread.Sleep(200);
                    await btsk.ConnectAsync();
                    Thread.Sleep(200);
                    break;
                }
                catch (Exception e)
                {
                    GToast.Show("Tent " + vez.ToString() + " Com Imp", true);
                    Utils.Nada(e);
                    if (btsk != null) Close();
                    if (vez == 2)
                    {
                        throw new Exception("Impressora indisponível(2).\nVerificar se a impressora está ligada com bobina.\nCaso esteja ligada e o erro persistir, verificar o pareamento bluetooth do tablet com a impressora.");
                    }
                    vez++;
                    Thread.Sleep(200);
                }
            }
        }

        protected static String LF = b2s(new byte[] { 10 });
        protected static String b2s(byte[] b)
        {
            return System.Text.Encoding.UTF8.GetString(b);
        }
        public String FONT_DEFAULTX()
        {
            return b2s(new byte[] { 27, 33, 0 });
        }
        /// <summary>
        /// CharTeste and CharZero both return one LF. TesteConexaoz sends it as a harmless probe
        /// byte.
        /// </summary>
        public String CharTeste()
        {
            return b2s(new byte[] { 10 });
        }
        public String CharZero()
        {
            return b2s(new byte[] { 10 });
        }

        /// <summary>
        /// As in the USB base, print errors go to the retry dialog through the GSlip overload's
        /// canretry default. This catch therefore sees only failures that happen before printing
        /// starts.
        /// </summary>
        public override async Task TesteImpressaoz()
        {
            try
            {
                GToast.Show("Teste 1", false, Android.Widget.ToastLength.Long);
                GSlip g = GSlip.Criar(pname);
                GToast.Show("Teste 2", false, Android.Widget.ToastLength.Long);
                g.Add(g.FONT_2() + "TESTE DE IMPRESSORA");
                g.Add(g.FONT_2() + "12345678901234567890123456789012345678901234");
                g.Add(g.FONT_2() + "TESTE DE IMPRESSORA ");
                g.Add(g.FONT_2() + "Nome: " + pname);
                g.Add(g.FONT_2() + "Modelo: " + Modelo.ToString());
                g.AddFonts();
                g.Add(g.FONT_2() + "Modelo: " + Modelo.ToString());
                await Imprimir(g);
            }
            catch (Exception e)
            {
                GToast.Show("Teste Erro " + e.Message, false, Android.Widget.ToastLength.Long);
                Utils.Nada(e);
                throw new Exception("Impressora indisponível(0) .\nVerificar se a impressora está ligada com bobina.\nCaso esteja ligada e o erro persistir, verificar o pareamento bluetooth do tablet com a impressora.");
            }
        }
        /// <summary>
        /// Same as the USB version: q copies of LF, or an empty string for q of 0 or below.
        /// </summary>
        public String GetLF(int q = 1)
        {
            int i = 0;
            String s = "";
            while (q > i)
            {
                s = s + LF;
                i++;
            }
            return s;
        }
        /// <summary>
        /// Opens the socket if needed and pads the text with LF lines. The text is then split at
        /// tabs into blocks and each block into lines, and lines are written in groups of five with
        /// a flush after each group. Each line is re-terminated with "\n", so tabs disappear and
        /// each block gains one more newline than it had. For example, a seven-line block is sent
        /// as five lines, then two.
        /// </summary>
        public override async Task Imprimir(String gsa, Boolean canretry, Boolean reimpressao = false, int corteinicio = -1, int cortefinal = -1)
        {
            // Records how far the call got. It appears only in the retry dialog's title.
            String l = "a";
            try
            {
                l = "b";
                if (btsk == null || (!btsk.IsConnected))
                {
                    l = "c";
                    await Open();
                }
                l = "e";
                int cinicio = ResolveCorteInicio(corteinicio);
                int cfinal = ResolveCorteFinal(cortefinal);
                String gs = GetLF(cinicio) + gsa + GetLF(cfinal);
                int cv = 0;
                foreach (String ss in gs.Split('\t'))
                {
                    int cb = 0;
                    String s = "";
                    foreach (String sss in ss.Split('\n'))
                    {
                        cb++;
                        cv++;
                        if (cv == 3 + cinicio && reimpressao)
                        {
                            s = s + FONT_DEFAULTX() + "*REIMPRESSAO     REIMPRESSAO     REIMPRESSAO*" + LF;
                        }
                        s = s + sss + "\n";
                        if (cb == 5)
                        {
                            Byte[] gsa2 = Encoding.UTF8.GetBytes(s);
                            await btsk.OutputStream.WriteAsync(gsa2, 0, gsa2.Length);
                            await btsk.OutputStream.FlushAsync();
                            cb = 0;
                            s = "";
                        }
                    }
                    if (s != "")
                    {
                        Byte[] gsa3 = Encoding.UTF8.GetBytes(s);
                        await btsk.OutputStream.WriteAsync(gsa3, 0, gsa3.Length);
                        await btsk.OutputStream.FlushAsync();
                    }
                }


                // The socket is closed after every successful print, so each print opens a new
                // connection.
                Close();
            }
            catch (Exception)
            {
                Close();
                if (canretry)
                {
                    // The retry uses the original unpadded text with reimpressao true, so padding
                    // is applied again and the reprint banner is inserted.
                    GDialog.ShowOptions("Erro Imprimindo (03) " + l, "Imprimindo", "Repetir", async () => { await Imprimir(gsa, canretry, true, corteinicio, cortefinal); }, "Desistir", () => { });
                }
                else
                {
                    throw new Exception("Erro imprimindo(04).\nVerificar se a impressora está ligada com bobina.\nCaso esteja ligada e o erro persistir, verificar o pareamento bluetooth do tablet com a impressora.");
                }
            }
        }
        /// <summary>
        /// Sends one LF over the existing socket, or over a newly opened one if there is none. If
        /// that fails, it always opens a fresh socket and tries once more. On success the socket
        /// stays open. The final error includes the step the first attempt reached.
        /// </summary>
        public override async Task TesteConexaoz()
        {
            String l = "a";
            try
            {
                if (btsk == null || (!btsk.IsConnected))
                {
                    l = "b";
                    await Open();
                }
                l = "c";
                Byte[] bTeste = System.Text.Encoding.UTF8.GetBytes(CharTeste());
                await btsk.OutputStream.WriteAsync(bTeste, 0, bTeste.Length); l = "d";
                await btsk.OutputStream.FlushAsync(); l = "e";
                return;
            }
            catch (Exception e)
            {
                Utils.Nada(e);
            }
            try
            {
                await Open();
                Byte[] bTeste = System.Text.Encoding.UTF8.GetBytes(CharTeste());
                await btsk.OutputStream.WriteAsync(bTeste, 0, bTeste.Length);
                await btsk.OutputStream.FlushAsync();
            }
            catch (Exception e)
            {
                Utils.Nada(e);
                throw new Exception("Impressora indisponível(1).\nVerificar se a impressora está ligada com bobina.\nCaso esteja ligada e o erro persistir, verificar o pareamento bluetooth do tablet com a impressora. " + l);
            }
        }

        /// <summary>
        /// Closes the output stream, then the socket, then clears btsk, so the next Imprimir or
        /// TesteConexaoz reopens. Errors are swallowed, and only a stream-close error is shown. The
        /// two 200 ms pauses make each call block for at least 400 ms.
        /// </summary>
        protected void Close()
        {
            String l = "a";
            try
            {
                if (btsk != null && btsk.OutputStream != null)
                {
                    btsk.OutputStream.Close();
                }
            }
            catch (Exception e)
            {
                Utils.Nada(e);
                GToast.Show("Err Clo P:" + l + " " + e.Message, true);
            }
            Thread.Sleep(200);
            try
            {
                if (btsk != null)
                {
                    btsk.Close();
                }

            }
            catch (Exception e)
            {
                Utils.Nada(e);
            }
            Thread.Sleep(200);
            try
            {
                btsk = null;
            }
            catch (Exception e)
            {
                Utils.Nada(e);
            }
        }

    }

}
