using System;
using System.IO;
using Rallato.Common.Mouth;

namespace Rallato.Shared.Nondb.PaintType
{
	/// <summary>
	/// One fixed-size record of the paint bitmap data file, laid out as RecordLayout_8K is: index
	/// and length (4 bytes each), a data segment of the slot's size, and the offset of the next
	/// record (4 bytes). Also holds the key and value types of the index file.
	/// </summary>
	internal class RecordLayout
	{
		/// <summary>
		/// Index key of one image; equal field for field when built from a file name and from a
		/// lookup.
		/// </summary>
		[Serializable]
		public struct IndexKey
		{
			public int teethno;
			public int painttype;
			public EPaint2DSurfMaskFlags mod1;
			public EPaint2DSurfMaskFlags mod2;
			public EPaint2DSurfMaskFlags mod3;
		}

		/// <summary>
		/// Where the image's record starts in the data file, and the image's size in bytes.
		/// </summary>
		[Serializable]
		public struct IndexValue
		{
			public int offset;
			public int filesize;
		}

		private readonly int m_dataSegmentSize;
		private byte[] m_data;

		protected RecordLayout(int dataSegmentSize)
		{
			m_dataSegmentSize = dataSegmentSize;
			m_data = new byte[dataSegmentSize];
		}

		// Setting datasegment; a source longer than the segment makes Array.Copy throw.
		public void CopyBytes(ref byte[] bufferBig)
		{
			m_data = new byte[m_dataSegmentSize];
			Array.Copy(bufferBig, m_data, bufferBig.Length);
		}

		public byte[] ToByteArray()
		{
			MemoryStream ms = new MemoryStream((int)ObjectSize);
			BinaryWriter bw = new BinaryWriter(ms);
			bw.Write(Index);
			bw.Write(Length);
			bw.Write(m_data);
			bw.Write(RecToNextPtr);
			return ms.ToArray();
		}

		/// <summary>
		/// Writes at the stream's current position; the offset argument is not used.
		/// </summary>
		public void Write(Stream _fs, int offset)
		{
			byte[] buffer = ToByteArray();
			_fs.Write(buffer, 0, buffer.Length);
		}

		public uint Index;
		public uint Length;
		public uint RecToNextPtr;

		public byte[] Data
		{
			get { return m_data; }
		}

		public int DATASEGMENTSIZE
		{
			get { return m_dataSegmentSize; }
		}

		public uint ObjectSize
		{
			get { return (uint)(m_dataSegmentSize + 12); }
		}
	}

	internal class RecordLayout_1K : RecordLayout { public RecordLayout_1K() : base(1000) { } }
	internal class RecordLayout_3K : RecordLayout { public RecordLayout_3K() : base(3000) { } }
	internal class RecordLayout_4K : RecordLayout { public RecordLayout_4K() : base(4000) { } }
	internal class RecordLayout_5K : RecordLayout { public RecordLayout_5K() : base(5000) { } }
	internal class RecordLayout_7K : RecordLayout { public RecordLayout_7K() : base(7000) { } }
	internal class RecordLayout_15K : RecordLayout { public RecordLayout_15K() : base(15000) { } }
	internal class RecordLayout_17K : RecordLayout { public RecordLayout_17K() : base(17000) { } }
	internal class RecordLayout_18K : RecordLayout { public RecordLayout_18K() : base(18000) { } }
	internal class RecordLayout_19K : RecordLayout { public RecordLayout_19K() : base(19000) { } }
	internal class RecordLayout_20K : RecordLayout { public RecordLayout_20K() : base(20000) { } }
	internal class RecordLayout_21K : RecordLayout { public RecordLayout_21K() : base(21000) { } }
	internal class RecordLayout_22K : RecordLayout { public RecordLayout_22K() : base(22000) { } }
	internal class RecordLayout_23K : RecordLayout { public RecordLayout_23K() : base(23000) { } }
	internal class RecordLayout_24K : RecordLayout { public RecordLayout_24K() : base(24000) { } }
	internal class RecordLayout_25K : RecordLayout { public RecordLayout_25K() : base(25000) { } }
	internal class RecordLayout_26K : RecordLayout { public RecordLayout_26K() : base(26000) { } }
	internal class RecordLayout_27K : RecordLayout { public RecordLayout_27K() : base(27000) { } }
	internal class RecordLayout_35K : RecordLayout { public RecordLayout_35K() : base(35000) { } }
	internal class RecordLayout_37K : RecordLayout { public RecordLayout_37K() : base(37000) { } }
}
