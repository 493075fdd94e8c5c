using System;
using System.Security.Cryptography;
using System.Text;

namespace PRIRORIO.Service.Code
{
	/// <summary>
	/// Encrypts the portal password kept in the settings file (AES, base64 text).
	/// </summary>
	public static class Encryption
	{
		private static readonly byte[] mKey = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("GarriTro.Settings.Password"));

		public static string EncryptString(string Text)
		{
			using (Aes aes = Aes.Create())
			{
				aes.Key = mKey;
				aes.GenerateIV();
				byte[] plain = Encoding.UTF8.GetBytes(Text ?? string.Empty);
				byte[] cipher = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length);
				byte[] result = new byte[aes.IV.Length + cipher.Length];
				aes.IV.CopyTo(result, 0);
				cipher.CopyTo(result, aes.IV.Length);
				return Convert.ToBase64String(result);
			}
		}

		/// <summary>
		/// An empty or unreadable value gives an empty string.
		/// </summary>
		public static string DecryptString(string Text)
		{
			try
			{
				byte[] data = Convert.FromBase64String(Text);
				using (Aes aes = Aes.Create())
				{
					aes.Key = mKey;
					byte[] iv = new byte[16];
					Array.Copy(data, iv, 16);
					aes.IV = iv;
					return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16));
				}
			}
			catch
			{
				return string.Empty;
			}
		}
	}
}
