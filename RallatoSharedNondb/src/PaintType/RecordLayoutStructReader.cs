using System.Drawing;
using System.IO;

namespace Rallato.Shared.Nondb.PaintType
{
	/// <summary>
	/// Reads one image record of the paint bitmap data file: at the record's offset lie its index
	/// and length (4 bytes each), then the image bytes.
	/// </summary>
	internal class RecordLayoutStructReader : IRecordLayoutStructReader
	{
		private string m_datFile;
		private FileStream m_fs;
		private Bitmap m_data;

		public RecordLayoutStructReader(string datFile)
		{
			m_datFile = datFile;
		}

		public void Open()
		{
			m_fs = new FileStream(m_datFile, FileMode.Open, FileAccess.Read, FileShare.Read);
		}

		/// <summary>
		/// Writes the image to a new temporary file, returned in file as "&lt;temp file&gt;.bmp",
		/// and loads the bitmap from it.
		/// </summary>
		public Bitmap Read(int offset, int ssize, ref string file)
		{
			m_fs.Seek(offset + 8, SeekOrigin.Begin);
			byte[] image = new BinaryReader(m_fs).ReadBytes(ssize);
			file = Path.GetTempFileName() + ".bmp";
			File.WriteAllBytes(file, image);
			m_data = new Bitmap(file);
			return m_data;
		}

		public void Close()
		{
			if (m_fs != null)
				m_fs.Close();
			m_fs = null;
		}

		public void CleanUp()
		{
			Close();
			m_data = null;
		}

		public Bitmap Data
		{
			get { return m_data; }
		}

		public bool EOF
		{
			get { return m_fs == null || m_fs.Position >= m_fs.Length; }
		}
	}
}
