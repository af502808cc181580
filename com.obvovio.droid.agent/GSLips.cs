/*
 * Builds print scripts as strings for each printer model. GSlipBlueTooth appends text, line feeds
 * and raw printer control bytes to one private string, which GetScript returns. Each model
 * subclass only picks its model and a wide (Largo) or narrow (Estreito) layout; the Sunmi one also
 * changes its font commands. Control bytes are kept as characters decoded from UTF-8. Every byte
 * used here is below 0x80, so it maps to exactly one character and re-encodes to the same byte
 * when a printer class writes the script as UTF-8.
 */
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using Newtonsoft.Json;
using BelroVan.Pcl.Dto;
using System.Text;

namespace com.obvovio.droid.agent
{
    public class GSlipBlueTooth : GSlip
    {
        /// <summary>
        /// Accumulated script. Nothing in this class clears it, so one instance builds one slip.
        /// </summary>
        private string linha = "";
        public string LF = b2s(new byte[] { 0x0A });

        public GSlipBlueTooth(BelroVan.Pcl.Dto.Impressora.ENModelo mod, ENLayout lay) : base(mod, lay)
        {

        }

        public override string GetScript()
        {
            return linha;
        }


        protected static string b2s(byte[] b)
        {
            return Encoding.UTF8.GetString(b);
        }

        protected static string b2s(byte b)
        {
            return Encoding.UTF8.GetString(new byte[] { b });
        }

        /// <summary>
        /// The font and style commands are returned, not appended; callers embed these strings in
        /// the text they pass to Add.
        /// </summary>
        public override string FONT_2()
        {
            return b2s(new byte[] { 27, 0x21, 0 });
        }

        public override string FONT_3()
        {
            return b2s(new byte[] { 27, 0x21, 48 });
        }

        public override string NEGRITOON()
        {
            return b2s(new byte[] { 27, 69, 1 });
        }
        public override string NEGRITOOFF()
        {
            return b2s(new byte[] { 27, 69, 0 });
        }

        /// <summary>
        /// These return the same bytes as NEGRITOON/NEGRITOOFF, so changing one pair does not
        /// change the other.
        /// </summary>
        public override string DOUBLESTRIKEON()
        {
            return b2s(new byte[] { 27, 69, 1 });
        }

        public override string DOUBLESTRIKEOFF()
        {
            return b2s(new byte[] { 27, 69, 0 });
        }

        /// <summary>
        /// A tab marks a flush point: GPrinterI58LUXPAY.Imprimir splits the script on tabs and
        /// flushes after each part.
        /// </summary>
        public override string FLUSH()
        {
            return Utils.Chr(9);
        }

        public override string Reimpressao()
        {
            // The banner starts with the FONT_2 sequence and ends with LF, but it is only
            // returned; the caller must add it to the script.
            return FONT_2() + "REIMPRESSAO REIMPRESSAO REIMPRESSAO REIMPRESSAO" + LF;
        }

        public override void AddFlush()
        {
            linha += FLUSH();
        }
        public override void Add(string txt)
        {
            // Accents are stripped before appending, and every call ends the line with LF.
            linha += txt.ToSemAcento();
            AddLF();
        }

        /// <summary>
        /// A call with only the text binds to Add(string), so this overload runs only when a width
        /// is passed. Each piece returned by Utils.QuebrarLinhas goes through Add(string), which
        /// strips accents again and ends the piece with LF.
        /// </summary>
        public override void Add(string txt, int carspl = 46)
        {
            foreach (var s in Utils.QuebrarLinhas(txt.ToSemAcento(), carspl))
            {
                Add(s);
            }
        }
        private void AddB(byte[] bt)
        {
            linha += System.Text.Encoding.UTF8.GetString(bt);
        }
        /// <summary>
        /// A q of zero or less appends nothing.
        /// </summary>
        public override void AddLF(int q = 1)
        {
            for (int i = 0; i < q; i++)
            {
                linha += LF;
            }
        }
    }

    public class GSlipIDesconhecida : GSlipBlueTooth
    {
        public GSlipIDesconhecida() : base(Impressora.ENModelo.IDesconhecida, ENLayout.Largo)
        {

        }
    }
    public class GSlipIDPP350 : GSlipBlueTooth
    {
        public GSlipIDPP350() : base(Impressora.ENModelo.IDPP350, ENLayout.Largo)
        {
        }
    }
    public class GSlipIRPP300BU : GSlipBlueTooth
    {
        public GSlipIRPP300BU() : base(Impressora.ENModelo.IRPP300BU, ENLayout.Largo)
        {
        }
    }

    public class GSlipIPOS8001DD : GSlipBlueTooth
    {
        public GSlipIPOS8001DD() : base(Impressora.ENModelo.IPOS8001DD, ENLayout.Largo)
        {
        }
    }
    public class GSlipIPOS8001DD2 : GSlipBlueTooth
    {
        public GSlipIPOS8001DD2() : base(Impressora.ENModelo.IPOS8001DD2, ENLayout.Largo)
        {
        }
    }
    public class GSlipIMTP3Printer : GSlipBlueTooth
    {
        public GSlipIMTP3Printer() : base(Impressora.ENModelo.IMTP3, ENLayout.Largo)
        {
        }
    }
    /// <summary>
    /// Estreito is used by I58MMA, Sunmi, I58Gertec and I58LUXPAY; every other model here uses
    /// Largo.
    /// </summary>
    public class GSlipI58MMA : GSlipBlueTooth
    {
        public GSlipI58MMA() : base(Impressora.ENModelo.I58MMA, ENLayout.Estreito)
        {
        }
    }
    /// <summary>
    /// On Sunmi, DOUBLESTRIKEON is appended after each font command.
    /// </summary>
    public class GSlipISunmi : GSlipBlueTooth
    {
        public GSlipISunmi() : base(Impressora.ENModelo.ISUNMI, ENLayout.Estreito)
        {
        }

        public override string FONT_2()
        {
            return b2s(new byte[] { 27, 0x21, 0 }) + DOUBLESTRIKEON();
        }

        public override string FONT_3()
        {
            return b2s(new byte[] { 27, 0x21, 48 }) + DOUBLESTRIKEON();
        }
    }
    public class GSlipI58Gertec : GSlipBlueTooth
    {
        public GSlipI58Gertec() : base(Impressora.ENModelo.I58Gertec, ENLayout.Estreito)
        {
        }
    }
    public class GSlipI58LUXPAY : GSlipBlueTooth
    {
        public GSlipI58LUXPAY() : base(Impressora.ENModelo.I58LUXPAY, ENLayout.Estreito)
        {
        }
    }
    public class GSlipIUsbGenerica : GSlipBlueTooth
    {
        public GSlipIUsbGenerica() : base(Impressora.ENModelo.IUsbGenerica, ENLayout.Largo)
        {
        }
    }
    public class GSlipIABCT : GSlipBlueTooth
    {
        public GSlipIABCT() : base(Impressora.ENModelo.IABCT, ENLayout.Largo)
        {
        }
    }
}
