/*
 * Converts a fixed-size record (two 32-bit header values, an 8000-byte data segment and a trailing
 * 32-bit value) between streams and a managed object. Two readers fill a full buffer, pin it and
 * map it onto the class with PtrToStructure. The third reader reads each field in turn.
 * ToByteArray and Write go the other way. Every buffer is sized from the nested TSSize, so the
 * field order and packing here must match the bytes on disk.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace Rallato.Shared.Nondb.PaintType
{
	/// <summary>
	/// Pack=1 removes padding, so the marshaled size is 4 + 4 + 8000 + 4 = 8012 bytes, which is
	/// what TSSize reports.
	/// </summary>
	[StructLayout(LayoutKind.Sequential, Pack =1)]
		internal class RecordLayout_8K
	{
		const int RL_DATASEGMENTSIZE = 8000;

		[MarshalAs(UnmanagedType.U4)]
		uint indexField;
    
		[MarshalAs(UnmanagedType.U4)]
		uint lengthField;
    
		/// <summary>
		/// ByValArray embeds exactly RL_DATASEGMENTSIZE bytes inline between the two header values
		/// and the trailing value.
		/// </summary>
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = RL_DATASEGMENTSIZE)]
		byte[] byteArrayField;
    
		[MarshalAs(UnmanagedType.U4)]
		uint recToNextPtrField;

		public static RecordLayout_8K FromBinaryReaderBlock(BinaryReader br)
		{
			// ReadBytes can return fewer bytes than asked at end of stream; such a short buffer
			// is rejected before it is mapped onto the structure.
			byte[] buffer = br.ReadBytes(TSSize.Size);
			if (buffer.Length < TSSize.Size)
				throw new EndOfStreamException();

			// Pinning stops the garbage collector from moving the buffer while PtrToStructure
			// reads through its raw address; the handle is freed right after.
			GCHandle gch = GCHandle.Alloc(buffer, GCHandleType.Pinned);
			RecordLayout_8K recordLayout = (RecordLayout_8K)Marshal.PtrToStructure(gch.AddrOfPinnedObject(), typeof(RecordLayout_8K));

			gch.Free();
			return recordLayout;
		}

		/// <summary>
		/// Reads the fields in declaration order as little-endian values. A stream that ends inside
		/// the data segment gives a shorter array with no error, while a missing uint makes
		/// ReadUInt32 throw EndOfStreamException.
		/// </summary>
		public static RecordLayout_8K FromBinaryReaderField(BinaryReader br)
		{
			RecordLayout_8K recordLayout = new RecordLayout_8K();

			recordLayout.indexField = br.ReadUInt32();
			recordLayout.lengthField = br.ReadUInt32();
			recordLayout.byteArrayField = br.ReadBytes(RL_DATASEGMENTSIZE);
			recordLayout.recToNextPtrField = br.ReadUInt32();

			return recordLayout;
		}

		public static RecordLayout_8K FromFileStream(FileStream fs)
		{
			byte[] buffer = new byte[TSSize.Size];

			// Read may return fewer bytes than asked, so the loop adds up partial reads until 8012
			// bytes arrive; a return of 0 means end of stream.
			for (int bytesRead = 0, n; bytesRead < buffer.Length; bytesRead += n)
				if ((n = fs.Read(buffer, bytesRead, buffer.Length - bytesRead)) == 0)
					throw new EndOfStreamException();

			GCHandle gch = GCHandle.Alloc(buffer, GCHandleType.Pinned);
			RecordLayout_8K recordLayout = (RecordLayout_8K)Marshal.PtrToStructure(gch.AddrOfPinnedObject(), typeof(RecordLayout_8K));

			gch.Free();
			return recordLayout;
		}

		public byte[] ToByteArray()
		{
			byte[] buffer = new byte[TSSize.Size];
			GCHandle gch = GCHandle.Alloc(buffer, GCHandleType.Pinned);
			Marshal.StructureToPtr(this, gch.AddrOfPinnedObject(), false);
			gch.Free();
			return buffer;
		}

		public void Write(Stream _fs, int offset)
		{
			if (_fs == null)
				throw new Exception("Cannot call write on closed CTestStructWriter");

			byte[] buffer = this.ToByteArray();
			_fs.Write(buffer, 0, buffer.Length);       
		}

		// Setting datasegment
		public void CopyBytes(ref byte[] bufferBig)
		{
			// Always allocates a fresh 8000-byte segment. A 100-byte input leaves the last 7900
			// bytes zero, and an input longer than 8000 makes Array.Copy throw ArgumentException.
			byteArrayField = new byte[RL_DATASEGMENTSIZE];
			Array.Copy(bufferBig, byteArrayField, bufferBig.Length);
		}

		public uint Index
		{
			get{ return indexField; }
			set{ indexField = value; }
		}
		public uint Length
		{
			get{ return lengthField; }
			set{ lengthField = value; }
		}
		public uint RecToNextPtr
		{
			get{ return recToNextPtrField; }
			set{ recToNextPtrField = value; }
		}
		public byte[] Data
		{
			get{ return byteArrayField; }
		}		    
		public int DATASEGMENTSIZE
		{
			get{ return RL_DATASEGMENTSIZE; }
		}
		public uint ObjectSize
		{
			get { return (uint)TSSize.Size; }
		}
    
		// Internal class to determine TS size.
		internal sealed class TSSize
		{
			public static int _size;
        
			static TSSize()
			{
				// Marshal.SizeOf is computed once, on first access to TSSize, and reused by every
				// reader and by ToByteArray.
				_size = Marshal.SizeOf(typeof(RecordLayout_8K));
			}
        
			public static int Size
			{
				get{ return _size; }
			}
		}
	}
}
