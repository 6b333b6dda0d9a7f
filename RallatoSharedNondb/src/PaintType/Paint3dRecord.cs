/*
 * Holds one paint record for a tooth image: two ids, three surface masks, a status, and a bitmap
 * fetched from the PaintTypeUtility singleton, which also reports a file path through its ref
 * argument. The six-argument constructor stores the values and fetches the bitmap at once. The
 * parameterless constructor leaves every field at its default for callers to set through the
 * properties. Dispose frees the bitmap and deletes the reported file and its name without ".bmp",
 * retrying while deletion fails.
 */
using System;
using System.Drawing;

namespace Rallato.Shared.Nondb.PaintType
{
	public class Paint3dRecord : IDisposable
	{
		#region Constructors And Destructors
		public Paint3dRecord()
		{
		}

		public Paint3dRecord(short toothImageId, short paintId, short surfacesBitMask1, short surfacesBitMask2, short surfacesBitMask3, short status)
		{
			Load(toothImageId,paintId,surfacesBitMask1,surfacesBitMask2,surfacesBitMask3,status);
		}
		#endregion
		
		#region Regular Methods
		private void Load(short toothImageId, short paintId, short surfacesBitMask1, short surfacesBitMask2, short surfacesBitMask3, short status)
		{
			m_toothImageId = toothImageId;
			m_paintId = paintId;
			m_status = status;
			m_surfacesBitMask1 = surfacesBitMask1;
			m_surfacesBitMask2 = surfacesBitMask2;
			m_surfacesBitMask3 = surfacesBitMask3;

			PaintTypeUtility myUtil = PaintTypeUtility.Instance;

			Rallato.Common.Mouth.EPaint2DSurfMaskFlags mask1 = (Rallato.Common.Mouth.EPaint2DSurfMaskFlags)surfacesBitMask1;
			Rallato.Common.Mouth.EPaint2DSurfMaskFlags mask2 = (Rallato.Common.Mouth.EPaint2DSurfMaskFlags)surfacesBitMask2;
			Rallato.Common.Mouth.EPaint2DSurfMaskFlags mask3 = (Rallato.Common.Mouth.EPaint2DSurfMaskFlags)surfacesBitMask3;

			try
			{
				// The bitmap is cloned so this record owns its own copy; the one ReadData returned
				// is disposed.
				using (Bitmap read = myUtil.ReadData(m_toothImageId,m_paintId, mask1 , mask2 , mask3, ref m_file))
					m_data = (Bitmap)read.Clone();
				// DataSize is a marker, not a length: 32767 after a successful fetch, and
				// unchecked (short)0x8000, which is -32768, after a failure.
				m_dataSize = 32767;
				m_retrievesuccess = true;
			}
			catch
			{
				// Any exception, from ReadData or from Clone, leaves the record with no bitmap and
				// Success false.
				m_data = null;
				m_dataSize = unchecked((short)0x8000);
				m_retrievesuccess = false;
			}
		}

		public void Dispose()
		{
			if (m_data != null)
			{
				m_data.Dispose();
			}
 
			// Up to ten retries, 50 ms apart, follow a failed first attempt, so there are at most
			// eleven tries and about half a second of waiting; after that Dispose returns without
			// error.
			if (!CleanUp())
			{
				for (int i = 0; i < 10; i++)
				{
					System.Threading.Thread.Sleep(50);

					if (CleanUp())
					{
						return;
					}
				}
			}
		}

		private bool CleanUp()
		{
			try
			{
				System.IO.File.Delete(m_file);
				// m_file itself is shortened, e.g. "a.bmp" becomes "a". A retry after the first
				// delete succeeded therefore tries the shortened path twice, and File returns that
				// path afterwards.
				m_file = m_file.Replace(".bmp","");
				System.IO.File.Delete(m_file);
			}
			catch(Exception e)
			{
				System.Diagnostics.Debug.WriteLine(e.StackTrace);
				return false;
			}

			return true;
		}
		#endregion

		#region Properties
		public short ToothImageId
		{
			get{ return m_toothImageId; } 
			set { m_toothImageId = value; }
		}

		public short PaintId
		{
			get{ return m_paintId; } 
			set { m_paintId = value; }
		}

		public short SurfacesBitMask1
		{
			get{ return m_surfacesBitMask1; } 
			set { m_surfacesBitMask1 = value; }
		}

		public short SurfacesBitMask2
		{
			get{ return m_surfacesBitMask2; } 
			set { m_surfacesBitMask2 = value; }
		}

		public short SurfacesBitMask3
		{
			get{ return m_surfacesBitMask3; } 
			set { m_surfacesBitMask3 = value; }
		}

		public short DataSize
		{
			get{ return m_dataSize; }
			set { m_dataSize = value; }
		}

		public Bitmap Data
		{
			get{ return m_data ;}
			set { m_data = value; }
		}

		public string File
		{
			get{ return m_file;}
			set { m_file = value; }
		}

		public short ChartStatus 
		{
			get { return m_status; }
			set { m_status = value; }
		}

		public bool Success
		{
			get{ return m_retrievesuccess ;}
			set { m_retrievesuccess = value; }
		}
		#endregion

		#region Member Variables
		private short m_toothImageId;
		private short m_paintId;
		private short m_surfacesBitMask1;
		private short m_surfacesBitMask2;
		private short m_surfacesBitMask3;
		private short m_dataSize;
		private Bitmap m_data;
		private string m_file;
		private short m_status;
		private bool m_retrievesuccess;
		#endregion
	}
}
