/*
 * Serves a table that maps EPaintType values to integer codes, held in an internal
 * PaintTypeCodesData object and reached through the PaintTypeCodes singleton. Instance loads
 * PaintTypeCodes.dat on first use under a lock. The wrapper's Item and "Code" indexer pass each
 * lookup to the shared data in the static m_instance field.
 */
using System;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.IO;

namespace Rallato.Shared.Nondb.PaintType
{
	public class PaintTypeCodes : System.IDisposable
	{
		private static volatile PaintTypeCodesData m_instance;
		private static volatile PaintTypeCodes m_binstance;
		private static object m_syncroot = new object();

		public static PaintTypeCodes Instance
		{
			get
			{
				if (null == m_binstance) 
				{
					lock (m_syncroot)
					{
						// If Initialize throws here, m_instance stays set with no table. The next
						// Instance call then skips loading, and every lookup returns null.
						if (null == m_instance)
						{
							m_instance = new PaintTypeCodesData();
							m_instance.Initialize();
						}

						m_binstance = new PaintTypeCodes(m_instance);
					}
				}

				return m_binstance; 
			}
		}

		public PaintTypeCodes()
		{
		}

		private PaintTypeCodes(PaintTypeCodesData data)
		{
			m_instance = data;
		}

		public void Dispose()
		{
			GC.SuppressFinalize(this);
		}

		~PaintTypeCodes()
		{
		}

		/// <summary>
		/// Rebuilds and rewrites the file even when no data was ever loaded, replacing the table
		/// that other callers share.
		/// </summary>
		public void Save()
		{
			if(m_instance == null)
			{
				m_instance = new PaintTypeCodesData();
			}

			m_instance.Save();
		}
		public object Item(object key)
		{
			return m_instance.Item(key);
		}

		/// <summary>
		/// An indexer is named Item by default, which would clash with the Item method, so this
		/// attribute names it Code instead.
		/// </summary>
		[System.Runtime.CompilerServices.IndexerName("Code")]
		public object this[object key]
		{
			get { return Item(key); }
		}
		
	}

	[Serializable]
	internal class PaintTypeCodesData : DOImplementor, System.IDisposable, System.Runtime.Serialization.ISerializable
	{
		private static object m_syncroot = new object();
		private System.Collections.Hashtable data;

		public PaintTypeCodesData() 
		{
		}

		#region Constructors and Destructors
		public PaintTypeCodesData(SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
		{
			this.data = (System.Collections.Hashtable)info.GetValue("data",typeof(System.Collections.Hashtable));
		}

		~PaintTypeCodesData()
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
			FileStream fs = new FileStream(GetInstallDir() + "PaintTypeCodes.dat",FileMode.Open);
			BinaryFormatter bf = new BinaryFormatter();

			try
			{
				data = (System.Collections.Hashtable)bf.Deserialize(fs);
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
			data = new System.Collections.Hashtable();

			// Keys are EPaintType values 0 through 46, 47 entries, each mapped to its own number,
			// so (EPaintType)5 looks up 5. A plain boxed int key finds nothing, since it never
			// equals a boxed enum.
			for (int code = 0; code <= 46; code++)
			{
				data.Add((Rallato.Common.Mouth.EPaintType)code, code);
			}
			
			FileStream fs = new FileStream(GetInstallDir() + "PaintTypeCodes.dat",FileMode.Create);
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

		#region CLRAccessor Methods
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
