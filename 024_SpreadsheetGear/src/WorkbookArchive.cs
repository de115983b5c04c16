/*
 * Packs every workbook in a workbook set into one compressed stream of little-endian records and
 * rebuilds a set from those bytes. Each record is an Int32 type, then an Int32 length, then its
 * payload. ToBytes writes a Header with the format, then a Workbook record (the saved file bytes)
 * and a FullName record (UTF-16 characters) for each workbook, and ends with End. Load reads
 * records in the same order and gives each FullName to the workbook opened just before it. Record
 * types it does not know are skipped by their length.
 */
using System;
using System.IO;
using System.Text;
using System.Linq;
using SpreadsheetGear;

/// <summary>
/// Packs the workbooks of a workbook set into a byte array or Base64 string and restores them.
/// </summary>
internal class WorkbookArchive : IDisposable
{
	private IWorkbookSet workbookSet;

	internal WorkbookArchive(IWorkbookSet workbookSet)
	{
		this.workbookSet = workbookSet;
	}

	/// <summary>
	/// Creates a new, empty set and fills it from the archive bytes.
	/// </summary>
	internal WorkbookArchive(byte[] data)
	{
		workbookSet = NameBuilderContext.Instance.CreateWorkbookSet();
		Load(data);
	}

	internal IWorkbookSet WorkbookSet
	{
		get { return workbookSet; }
		set { workbookSet = value; }
	}

	void IDisposable.Dispose()
	{
		if (workbookSet != null)
		{
			workbookSet.Dispose();
			workbookSet = null;
		}
	}

	internal void Load(byte[] data)
	{
		Stream stream = DecompressingStream.Create(new MemoryStream(data), false, -1L, data.Length);
		IWorkbook workbook = null;
		StringBuilder name = new StringBuilder();
		while (true)
		{
			RecordType type = (RecordType)ReadInt32(stream);
			int length = ReadInt32(stream);
			switch (type)
			{
				case RecordType.End:
					return;
				case RecordType.Header:
					// The Header payload is one Int32 format value, which is read and then
					// ignored.
					ReadInt32(stream);
					continue;
				case RecordType.Workbook:
					workbook = workbookSet.Workbooks.OpenFromMemory(ReadBytes(stream, length));
					continue;
				case RecordType.FullName:
					// The length is in bytes and each character takes two, so it must be even;
					// "Book1" is stored with length 10.
					if (length < 0 || (length & 1) != 0)
					{
						throw new InvalidDataException();
					}
					name.Length = 0;
					for (; length != 0; length -= 2)
					{
						name.Append(ReadChar(stream));
					}
					// Applies to the workbook from the latest Workbook record; if no Workbook
					// record came first, workbook is still null here.
					WorkbookAccess.GetWorkbook(workbook).FileInfo.SetFullName(name.ToString());
					continue;
			}
			// Skips the payload of any other record type.
			ReadBytes(stream, length);
		}
	}

	internal void LoadFromBase64(string text)
	{
		Load(Convert.FromBase64String(text));
	}

	internal byte[] ToBytes()
	{
		ChunkedMemoryStream output = new ChunkedMemoryStream();
		Stream stream = CompressingStream.Create(output);
		WriteInt32(stream, (int)RecordType.Header);
		WriteInt32(stream, 4);
		WriteInt32(stream, (int)ArchiveFormat.Default);
		for (int i = 0; i < workbookSet.Workbooks.Count; i++)
		{
			WorkbookImpl workbook = (WorkbookImpl)workbookSet.Workbooks[i];
			ChunkedMemoryStream buffer = new ChunkedMemoryStream();
			WorkbookSaveState saveState = workbook.saveState;
			// A workbook that has never been saved gets the default format and no path before it
			// is saved to the buffer.
			if (DocumentLocation.AreEqual(saveState.Location, null))
			{
				workbook.SetFormat(WorkbookFormat.Default);
				workbook.SetPath(null);
			}
			try
			{
				workbook.SaveToStream(buffer, workbook.fileFormat);
			}
			finally
			{
				// Restored even if saving throws, so archiving leaves the workbook's save state as
				// it was.
				workbook.saveState = saveState;
			}
			WriteInt32(stream, (int)RecordType.Workbook);
			WriteInt32(stream, (int)buffer.Length);
			buffer.WriteTo(stream, true);
			WriteInt32(stream, (int)RecordType.FullName);
			string fullName = workbook.FullName;
			WriteInt32(stream, fullName.Length * 2);
			for (int j = 0; j < fullName.Length; j++)
			{
				WriteChar(stream, fullName[j]);
			}
		}
		WriteInt32(stream, (int)RecordType.End);
		WriteInt32(stream, 0);
		// Closed before ToArray so the compressing stream has finished writing into output.
		stream.Close();
		return output.ToArray();
	}

	internal string ToBase64()
	{
		return Convert.ToBase64String(ToBytes());
	}

	private static byte[] ReadBytes(Stream stream, int count)
	{
		if (count < 0)
		{
			throw new InvalidDataException();
		}
		// Reads at most 81920 bytes at a time, so a large declared count does not allocate a
		// single buffer of that size up front.
		byte[] chunk = new byte[Math.Min(count, 81920)];
		MemoryStream buffer = new MemoryStream(chunk.Length);
		int remaining = count;
		while (remaining > 0)
		{
			int read = stream.Read(chunk, 0, Math.Min(remaining, chunk.Length));
			if (read <= 0)
			{
				throw new EndOfStreamException();
			}
			buffer.Write(chunk, 0, read);
			remaining -= read;
		}
		return buffer.ToArray();
	}

	private static int ReadByteChecked(Stream stream)
	{
		int value = stream.ReadByte();
		if (value < 0)
		{
			throw new EndOfStreamException();
		}
		return value;
	}

	private static char ReadChar(Stream stream)
	{
		int low = ReadByteChecked(stream);
		int high = ReadByteChecked(stream);
		return (char)(low | high << 8);
	}

	private static int ReadInt32(Stream stream)
	{
		int b0 = ReadByteChecked(stream);
		int b1 = ReadByteChecked(stream);
		int b2 = ReadByteChecked(stream);
		int b3 = ReadByteChecked(stream);
		// Little-endian: the bytes 01 00 00 00 give 1.
		return b0 | b1 << 8 | b2 << 16 | b3 << 24;
	}

	private static void WriteChar(Stream stream, char value)
	{
		stream.WriteByte((byte)(value & 255));
		stream.WriteByte((byte)(value >> 8 & 255));
	}

	private static void WriteInt32(Stream stream, int value)
	{
		stream.WriteByte((byte)(value & 255));
		stream.WriteByte((byte)(value >> 8 & 255));
		stream.WriteByte((byte)(value >> 16 & 255));
		stream.WriteByte((byte)(value >> 24 & 255));
	}

	private enum ArchiveFormat
	{
		Default
	}

	/// <summary>
	/// These numbers (Header 0, Workbook 1, FullName 2, End 3) are written into the archive, so
	/// changing their order changes the format.
	/// </summary>
	private enum RecordType
	{
		Header,
		Workbook,
		FullName,
		End
	}
}
