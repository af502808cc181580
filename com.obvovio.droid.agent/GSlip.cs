/*
 * Defines the abstract slip builder and a factory that picks the builder subclass for the printer
 * model stored under a printer name. The base members return empty strings or do nothing, so a
 * subclass that overrides none of them produces an empty script; GSlipBlueTooth overrides them.
 * AddFonts writes a font test using only these virtual members, so its output follows whichever
 * subclass Criar returned.
 */
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using Newtonsoft.Json;
using BelroVan.Pcl.Dto;
using System;

namespace com.obvovio.droid.agent
{
    public abstract class GSlip
    {
        public Impressora.ENModelo ModeloImpressora;
        public enum ENLayout
        {
            Largo,
            Estreito
        }

        protected GSlip(Impressora.ENModelo modelo, ENLayout lay)
        {
            ModeloImpressora = modelo;
            this.Layout = lay;
        }
        /// <summary>
        /// The model comes from GPrinter.LoadModelo for pnome. Each listed model maps to one
        /// subclass, and any other value throws with pnome in the message.
        /// </summary>
        public static GSlip Criar(string pnome = "")
        {
            var m = GPrinter.LoadModelo(pnome);
            switch (m)
            {
                case Impressora.ENModelo.IDesconhecida:
                    return new GSlipIDesconhecida();
                case Impressora.ENModelo.IDPP350:
                    return new GSlipIDPP350();
                case Impressora.ENModelo.IRPP300BU:
                    return new GSlipIRPP300BU();
                case Impressora.ENModelo.IPOS8001DD:
                    return new GSlipIPOS8001DD();
                case Impressora.ENModelo.IPOS8001DD2:
                    return new GSlipIPOS8001DD2();
                case Impressora.ENModelo.IMTP3:
                    return new GSlipIMTP3Printer();
                case Impressora.ENModelo.IUsbGenerica:
                    return new GSlipIUsbGenerica();
                case Impressora.ENModelo.IABCT:
                    return new GSlipIABCT();
                case Impressora.ENModelo.I58MMA:
                    return new GSlipI58MMA();
                case Impressora.ENModelo.I58Gertec:
                    return new GSlipI58Gertec();
                case Impressora.ENModelo.I58LUXPAY:
                    return new GSlipI58LUXPAY();
                case Impressora.ENModelo.ISUNMI:
                    return new GSlipISunmi();
                default:
                    throw new Exception("GSlip Mod Imp Desc:" + pnome);
            }
        }
        public virtual string GetScript() { return ""; }
        public virtual string FONT_2() { return ""; }
        public virtual string FONT_3() { return ""; }
        public virtual string NEGRITOON() { return ""; }
        public virtual string NEGRITOOFF() { return ""; }
        public virtual string DOUBLESTRIKEON() { return ""; }
        public virtual string DOUBLESTRIKEOFF() { return ""; }
        public virtual string FLUSH() { return ""; }
        /// <summary>
        /// Set by the constructor; each subclass passes Largo or Estreito to the base.
        /// </summary>
        public virtual ENLayout Layout { get; set; }

        public virtual void AddFlush()
        {
        }
        public virtual void Add(string txt)
        {
            
        }
        public virtual void Add(string txt, int carspl = 46)
        {
            
        }
        public virtual void AddLF(int q = 1)
        {
            
        }
        public virtual string Reimpressao() { return ""; }


        /// <summary>
        /// Each FONT_2 line carries a 48-character ruler and the FONT_3 line a 24-character ruler,
        /// so the printout shows how many characters fit per line in each font. Add with one
        /// argument picks the single-text overload, so in GSlipBlueTooth every line ends with LF.
        /// The embedded "\n" in the last Add splits that line in two.
        /// </summary>
        public void AddFonts()
        {
            AddLF(1);
            Add(this.FONT_2() + "FONTE 2");
            Add(this.FONT_2() + "123456789012345678901234567890123456789012345678");

            Add(this.FONT_3() + "FONTE 3");
            Add(this.FONT_3() + "123456789012345678901234");
            Add(this.FONT_3() + "FONTE 3");
            Add(this.FONT_3() + "\nPLAY bet");

            AddLF(1);
            
        }
    }
}
