/*
 * Persists named settings as one small file each in the app's personal folder, optionally
 * DES-encrypted with Contexto.AppSecret. Every typed Save overload turns its value into text and
 * hands it to SaveBase. Every typed Load reads text back through LoadBase and converts it. So each
 * Save/Load pair must agree on the text form: booleans are "1"/"0", dates use "yyyy/MM/dd
 * HH:mm:ss", and other objects go through Utils serialization. The file name is derived from the
 * setting name, so Save, Load and Delete for the same name all reach the same file.
 */
using Android.App;
using Java.Security;
using System;




using Android.Content;
using Android.Net;
using Android.Widget;
using Android.Appwidget;
using Android.Util;
using Android.Webkit;

using BelroVan.Pcl.Dto;



using Android;



using Android.Runtime;
using Android.Views;

using Newtonsoft.Json;
using System.Net.NetworkInformation;
using System.Net.Security;
using System.Net.Http;

using System.Net.Http.Headers;

namespace com.obvovio.droid.agent
{
    public class ConfigApp
    {
        public void Save(string setting, string value, bool cryp = true)
        {
            this.SaveBase(setting, value, cryp);
        }

        public void Save(string setting, DateTime value, bool cryp = true)
        {
            // Only whole seconds survive here; the format drops fractions of a second, and Load
            // cannot restore them.
            this.SaveBase(setting, value.ToString("yyyy/MM/dd HH:mm:ss"), cryp);
        }

        public void Save(string setting, bool value, bool cryp = true)
        {
            this.SaveBase(setting, value ? "1" : "0", cryp);
        }
        public void Save(string setting, decimal value, bool cryp = true)
        {
            this.SaveBase(setting, value.ToString(), cryp);
        }
        public void Save(string setting, int value, bool cryp = true)
        {
            this.SaveBase(setting, value.ToString(), cryp);
        }
        public void Save<T>(string setting, T value, bool cryp = true)
        {
            this.SaveBase(setting, Utils.SerializeToString(value), cryp);
        }
        public void Delete(string setting)
        {
            Utils.DeleteArq(this.GetFileName(setting), Environment.SpecialFolder.Personal);
        }

        /// <summary>
        /// An empty stored text counts as missing and returns def. A deserialization error is shown
        /// as a toast tagged with "des " plus the setting name and also returns def, so callers
        /// never receive the exception.
        /// </summary>
        public T Load<T>(string setting, T def, bool cryp = true)
        {
            try
            {
                string v = this.Load(setting, "", cryp);
                if (v == "") return def;
                return (T)Utils.DeserializeFromString(v, typeof(T));
            }
            catch(Exception er)
            {
                GToast.Show(er, "des " + setting);
            }
            return def;
        }

        public string Load(string setting, string def = "", bool cryp = true)
        {
            return this.LoadBase(setting, def, cryp);
        }
        public DateTime Load(string setting, DateTime def, bool cryp = true)
        {
            return Convert.ToDateTime(this.LoadBase(setting, def.ToString("yyyy/MM/dd HH:mm:ss"), cryp));
        }
        public bool Load(string setting, bool def, bool cryp = true)
        {
            var rs = def ? "1" : "0";
            // Any stored text other than "1" reads as false, so true comes back only if it was
            // saved by the bool Save overload.
            return this.LoadBase(setting, rs, cryp) == "1";
        }
        public decimal Load(string setting, decimal def, bool cryp = true)
        {
            return Extensions.ToDecimal(this.LoadBase(setting, def.ToString(), cryp));
        }
        public int Load(string setting, int def, bool cryp = true)
        {
            return Extensions.ToInt(this.LoadBase(setting, def.ToString(), cryp));
        }

        private string GetFileName(string setting)
        {
            // The name is lowercased before hashing, so "Foo" and "foo" share one file.
            return Utils.GerarMD5Hash("set_" + setting.ToLower() + ".set");
        }

        private void SaveBase(string seting, string val, bool cryp = true)
        {
            var v = val;
            if(cryp)
            {
                v = Crypto.Encrypt(v, Contexto.AppSecret, Crypto.ENAlgorithm.DES);
            }
            Utils.SaveArq(this.GetFileName(seting), v, Environment.SpecialFolder.Personal);
        }
        private string LoadBase(string seting, string def, bool cryp = true)
        {
            // Marker passed as LoadArq's default. Getting exactly this marker back means nothing
            // was stored, and def is returned without decrypting.
            var ti = "iu54-1";
            var v = Utils.LoadArq(this.GetFileName(seting), ti, Environment.SpecialFolder.Personal);
            if (ti == v) return def;
            // cryp must match the flag used when saving, because the file holds either ciphertext
            // or plain text and nothing records which.
            if (cryp)
            {
                return Crypto.Decrypt(v, Contexto.AppSecret, Crypto.ENAlgorithm.DES);
            }
            else
            {
                return v;
            }
        }
    }
}
