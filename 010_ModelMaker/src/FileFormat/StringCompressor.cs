using System;
using System.IO;
using System.IO.Compression;
using System.Text;

namespace ModelMaker
{
	/// <summary>
	/// What .obz/.obc files are made of: the model's JSON as UTF-8, gzip-compressed, written as
	/// Base64 text.
	/// </summary>
	public static class StringCompressor
	{
		public static string CompressString(string text)
		{
			byte[] raw = Encoding.UTF8.GetBytes(text ?? "");
			using (var output = new MemoryStream())
			{
				using (var gzip = new GZipStream(output, CompressionMode.Compress, true))
				{
					gzip.Write(raw, 0, raw.Length);
				}
				return Convert.ToBase64String(output.ToArray());
			}
		}

		/// <summary>
		/// The reverse of CompressString. Text that is not Base64 throws FormatException; Base64
		/// that is not gzip throws InvalidDataException.
		/// </summary>
		public static string DecompressString(string compressedText)
		{
			byte[] compressed = Convert.FromBase64String((compressedText ?? "").Trim());
			using (var input = new MemoryStream(compressed))
			using (var gzip = new GZipStream(input, CompressionMode.Decompress))
			using (var reader = new StreamReader(gzip, Encoding.UTF8))
			{
				return reader.ReadToEnd();
			}
		}
	}
}
