/*
 * Looks up a client's details by phone number. The number is adjusted with `Utils.AjusteTelefone`
 * and posted to the client-by-phone endpoint, and the server's reply is returned. A progress
 * dialog stays on the top activity while the request runs.
 */
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using System;
using Android.Widget;
using BelroVan.Pcl.Dto;
using BelroVan.Pcl;
using System.Threading.Tasks;

namespace com.obvovio.droid.agent
{
    public class Cliente
    {
        public static async Task<DetalhesWebPublicUser> GetClienteByTelefone(string tel)
        {
            DetalhesWebPublicUser r = null;
            try
            {
                Contexto.TopActivity.ShowProgressDialog("", true);
                TelefoneDto tex = new TelefoneDto();
                tex.Telefone = Utils.AjusteTelefone(tel,true);
                var rx = await Contexto.Ctx.RestClient.Post<TelefoneDto, DetalhesWebPublicUser>("api/v1/root/cliente/telefone", tex);
                r = rx;
                Contexto.TopActivity.HideProgressDialog();
            }
            catch (Exception ex)
            {
                // The dialog is hidden here as well as on success, so a failed request never
                // leaves the spinner up; the exception then goes to the caller.
                Contexto.TopActivity.HideProgressDialog();
                throw ex;
            }
            return r;
        }
    }
}
