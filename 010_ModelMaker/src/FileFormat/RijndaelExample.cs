using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;

namespace ModelMaker
{
	/// <summary>
	/// Password protection of model files (AES, the Rijndael cipher with 128-bit blocks). The key
	/// comes from the password through PBKDF2 (Rfc2898DeriveBytes) with a random salt; the file
	/// holds the salt (16 bytes), the IV (16 bytes) and then the cipher text. A wrong password
	/// fails the padding check and throws CryptographicException.
	/// </summary>
	public class RijndaelExample
	{
		private const int SaltLength = 16;
		private const int Iterations = 10000;

		/// <summary>
		/// Where the password comes from when none is given to the constructor: by default the
		/// user is asked.
		/// </summary>
		public static Func<string> AskForPassword { get; set; } =
			() => Messaging.ShowInput("Please enter the password for this file", "", null, null, "");

		private string _password;

		/// <summary>The password is asked for (AskForPassword) when first needed.</summary>
		public RijndaelExample()
		{
		}

		public RijndaelExample(string password)
		{
			_password = password;
		}

		private string password
		{
			get
			{
				if (_password == null)
				{
					_password = AskForPassword?.Invoke() ?? "";
				}
				return _password;
			}
		}

		public void EncryptStringToFile(string plainText, string filePath)
		{
			File.WriteAllBytes(filePath, Encrypt(plainText));
		}

		public string DecryptStringFromFile(string filePath)
		{
			return Decrypt(File.ReadAllBytes(filePath));
		}

		public async Task<string> DecryptStringFromFileAsync(string filePath)
		{
			byte[] data;
			using (var stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, true))
			{
				data = new byte[stream.Length];
				int read = 0;
				while (read < data.Length)
				{
					int n = await stream.ReadAsync(data, read, data.Length - read).ConfigureAwait(false);
					if (n == 0) { break; }
					read += n;
				}
			}
			string pw = password;
			return await Task.Run(() => decrypt(data, pw)).ConfigureAwait(false);
		}

		public byte[] Encrypt(string plainText)
		{
			byte[] salt = new byte[SaltLength];
			using (var rng = RandomNumberGenerator.Create())
			{
				rng.GetBytes(salt);
			}
			using (var aes = makeAes(password, salt))
			{
				aes.GenerateIV();
				using (var output = new MemoryStream())
				{
					output.Write(salt, 0, salt.Length);
					output.Write(aes.IV, 0, aes.IV.Length);
					using (var crypto = new CryptoStream(output, aes.CreateEncryptor(), CryptoStreamMode.Write))
					{
						byte[] raw = Encoding.UTF8.GetBytes(plainText ?? "");
						crypto.Write(raw, 0, raw.Length);
					}
					return output.ToArray();
				}
			}
		}

		public string Decrypt(byte[] data)
		{
			return decrypt(data, password);
		}

		private static string decrypt(byte[] data, string pw)
		{
			if (data == null || data.Length < SaltLength + 16)
			{
				throw new CryptographicException("The file is too short to be an encrypted model.");
			}
			byte[] salt = new byte[SaltLength];
			Array.Copy(data, salt, SaltLength);
			using (var aes = makeAes(pw, salt))
			{
				byte[] iv = new byte[aes.BlockSize / 8];
				Array.Copy(data, SaltLength, iv, 0, iv.Length);
				aes.IV = iv;
				int offset = SaltLength + iv.Length;
				using (var input = new MemoryStream(data, offset, data.Length - offset))
				using (var crypto = new CryptoStream(input, aes.CreateDecryptor(), CryptoStreamMode.Read))
				using (var reader = new StreamReader(crypto, Encoding.UTF8))
				{
					return reader.ReadToEnd();
				}
			}
		}

		private static Aes makeAes(string pw, byte[] salt)
		{
			var aes = Aes.Create();
			aes.Mode = CipherMode.CBC;
			aes.Padding = PaddingMode.PKCS7;
			using (var derive = new Rfc2898DeriveBytes(pw ?? "", salt, Iterations))
			{
				aes.Key = derive.GetBytes(32);
			}
			return aes;
		}
	}
}
