// Stand-in for the outside EncDecLib library, which cannot be had here: a small working
// replacement written from its callers (PeltaRix imports EncDecLib and calls
// DecryptString(text, key); the NorletraCore stand-in calls EncryptString(text, key)).
// AES-256 in CBC mode; the key is derived from the key string with PBKDF2 and a random salt.
// Cipher text = Base64(salt(16) + IV(16) + AES output).
// The class stands in the global namespace, so `Imports EncDecLib` brings its members into scope.
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

public static class EncDecLib
{
	private const int SaltSize = 16;
	private const int Iterations = 10000;

	public static string EncryptString(string text, string key)
	{
		var salt = new byte[SaltSize];
		using (var rng = RandomNumberGenerator.Create())
		{
			rng.GetBytes(salt);
		}

		using (var aes = CreateAes(key, salt))
		{
			aes.GenerateIV();
			using (var output = new MemoryStream())
			{
				output.Write(salt, 0, salt.Length);
				output.Write(aes.IV, 0, aes.IV.Length);
				using (var crypto = new CryptoStream(output, aes.CreateEncryptor(), CryptoStreamMode.Write))
				{
					var data = Encoding.UTF8.GetBytes(text ?? string.Empty);
					crypto.Write(data, 0, data.Length);
				}
				return Convert.ToBase64String(output.ToArray());
			}
		}
	}

	public static string DecryptString(string text, string key)
	{
		var all = Convert.FromBase64String(text);
		var salt = new byte[SaltSize];
		Array.Copy(all, salt, SaltSize);

		using (var aes = CreateAes(key, salt))
		{
			var iv = new byte[aes.BlockSize / 8];
			Array.Copy(all, SaltSize, iv, 0, iv.Length);
			aes.IV = iv;
			int offset = SaltSize + iv.Length;
			using (var decryptor = aes.CreateDecryptor())
			{
				var plain = decryptor.TransformFinalBlock(all, offset, all.Length - offset);
				return Encoding.UTF8.GetString(plain);
			}
		}
	}

	private static Aes CreateAes(string key, byte[] salt)
	{
		var aes = Aes.Create();
		aes.Mode = CipherMode.CBC;
		aes.Padding = PaddingMode.PKCS7;
		using (var derive = new Rfc2898DeriveBytes(key ?? string.Empty, salt, Iterations))
		{
			aes.Key = derive.GetBytes(32);
		}
		return aes;
	}
}
