/*
 * Builds, stores and looks up a table that maps EPaint2DSurfMaskFlags values to integer codes. The
 * table is kept as a BinaryFormatter-serialized Hashtable in MODCodes.dat, under the directory
 * GetInstallDir returns. Save rebuilds the table from fixed entries and overwrites the file, and
 * Initialize reads the file back. Item answers lookups from whichever table was last loaded, built
 * or assigned through Data; until one of those happens the table is null and every lookup returns
 * null.
 */
using System;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.IO;
using System.Collections;


namespace Rallato.Shared.Nondb.PaintType
{
	[Serializable]
	internal class MODCodesData : DOImplementor, System.IDisposable, System.Runtime.Serialization.ISerializable
	{
		private static object m_syncroot = new object();

		private Hashtable data;

		public MODCodesData() 
		{
		}
		#region Constructors and Destructors
		/// <summary>
		/// Restores the table from the "data" entry that GetObjectData writes, so the two names
		/// must stay the same.
		/// </summary>
		public MODCodesData(SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
		{
			this.data = (Hashtable)info.GetValue("data",typeof(Hashtable));
		}

		~MODCodesData()
		{
		}

		public void Dispose()
		{
			GC.SuppressFinalize(this);
		}
		#endregion

		#region Regular Methods
		public void Initialize()
		{
			// FileMode.Open throws when the file is missing, and this happens before the try, so
			// the table is left as it was.
			FileStream fs = new FileStream(GetInstallDir() + "MODCodes.dat",FileMode.Open);
			BinaryFormatter bf = new BinaryFormatter();

			try
			{
				data = (Hashtable)bf.Deserialize(fs);
			}
			catch (SerializationException e)
			{
				throw e;
			}
			finally 
			{
				fs.Close();
			}
		}
		
		public override void Save()
		{
			// Any loaded table is replaced. The values double from 1 to 32768, one bit per entry,
			// and Hashtable.Add throws if two of the listed flags are equal enum values.
			data = new Hashtable();
			
			data.Add(Rallato.Common.Mouth.EPaint2DSurfMaskFlags.f2DSurfMaskM,1);
			data.Add(Rallato.Common.Mouth.EPaint2DSurfMaskFlags.f2DSurfMaskO,2);
			data.Add(Rallato.Common.Mouth.EPaint2DSurfMaskFlags.f2DSurfMaskD,4);
			data.Add(Rallato.Common.Mouth.EPaint2DSurfMaskFlags.f2DSurfMaskL,8);
			data.Add(Rallato.Common.Mouth.EPaint2DSurfMaskFlags.f2DSurfMaskF,16);
			data.Add(Rallato.Common.Mouth.EPaint2DSurfMaskFlags.f2DSurfMaskV,32);
			data.Add(Rallato.Common.Mouth.EPaint2DSurfMaskFlags.f2DSurfMaskP,64);
			data.Add(Rallato.Common.Mouth.EPaint2DSurfMaskFlags.f2DSurfMaskE,128);
			data.Add(Rallato.Common.Mouth.EPaint2DSurfMaskFlags.f2DSurfMaskS,256);
			data.Add(Rallato.Common.Mouth.EPaint2DSurfMaskFlags.f2DSurfMaskT,512);
			data.Add(Rallato.Common.Mouth.EPaint2DSurfMaskFlags.f2DSurfMaskI,1024);
			data.Add(Rallato.Common.Mouth.EPaint2DSurfMaskFlags.f2DSurfMaskG,2048);
			data.Add(Rallato.Common.Mouth.EPaint2DSurfMaskFlags.f2DSurfMaskX,4096);
			data.Add(Rallato.Common.Mouth.EPaint2DSurfMaskFlags.f2DSurfMaskQ,8192);
			data.Add(Rallato.Common.Mouth.EPaint2DSurfMaskFlags.f2DSurfMaskH,16384);
			data.Add(Rallato.Common.Mouth.EPaint2DSurfMaskFlags.f2DSurfMask5,32768);

			FileStream fs = new FileStream(GetInstallDir() + "MODCodes.dat",FileMode.Create);
			BinaryFormatter bf = new BinaryFormatter();

			try
			{
				bf.Serialize(fs,data);
			}
			catch (SerializationException e)
			{
				throw e;
			}
			finally 
			{
				fs.Close();
			}
		}
		#endregion

		#region Static Methods
		/// <summary>
		/// Returns a new list of six fixed characters on each call; it does not read the table.
		/// </summary>
		public static ArrayList GetAllSurfaceMasks()
		{
			ArrayList array = new ArrayList();
			array.Add('M');
			array.Add('O');
			array.Add('D');
			array.Add('L');
			array.Add('F');
			array.Add('5');

			return array;
		}
		#endregion

		#region Properties
		public Hashtable Data
		{
			get 
			{
				return data;
			}
			set 
			{
				data = value;
			}
		}
		#endregion

		#region CLRAccessor Methods
		/// <summary>
		/// Null comes back both when no table is set and when the key is absent.
		/// </summary>
		public override object Item(object key)
		{
			if(data != null)
			{
				return data[key];
			}
			else
				return null;
		}

		public override void GetObjectData(SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
		{
			base.GetObjectData(info, context);
			info.AddValue("data", data);
		}
		#endregion
	}
}
