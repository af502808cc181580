using System;
using System.Security.Cryptography;
using System.Text;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// Symmetric encryption of text with a key phrase. The phrase's MD5 gives the 8-byte key and the
	/// 8-byte IV, so the same text and phrase always give the same Base64 result.
	/// </summary>
	public static class Crypto
	{
		public enum ENAlgorithm { DES }

		public static string Encrypt(string texto, string chave, ENAlgorithm alg)
		{
			using (var des = Criar(chave, alg))
			{
				var b = Encoding.UTF8.GetBytes(texto);
				return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(b, 0, b.Length));
			}
		}

		public static string Decrypt(string texto, string chave, ENAlgorithm alg)
		{
			using (var des = Criar(chave, alg))
			{
				var b = Convert.FromBase64String(texto);
				return Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(b, 0, b.Length));
			}
		}

		private static SymmetricAlgorithm Criar(string chave, ENAlgorithm alg)
		{
			var h = MD5.HashData(Encoding.UTF8.GetBytes(chave));
			var des = DES.Create();
			des.Mode = CipherMode.CBC;
			des.Padding = PaddingMode.PKCS7;
			des.Key = h[0..8];
			des.IV = h[8..16];
			return des;
		}
	}
}
