/*
 * Keeps a process-wide table of tooth codes in a Hashtable, persisted with BinaryFormatter to
 * TeethCodes.dat under GetInstallDir(). TeethCodes is a thin front end. Its Instance getter
 * creates the shared TeethCodesData under a lock and loads it from the file. Item and the indexer
 * are passed on to that data. The data sits in a static field shared by every TeethCodes,
 * including ones made with the public constructor. TeethCodesData.Save writes the file that
 * Initialize later reads.
 */
using System;
using System.IO;
using System.Collections;
using System.Threading;
using System.Runtime.Serialization.Formatters.Binary;
using System.Runtime.Serialization;
using Rallato.Common;
using Rallato.Common.Mouth;

namespace Rallato.Shared.Nondb.PaintType
{
	public class TeethCodes : IDisposable
	{
		private static volatile TeethCodesData m_instance;
		private static object m_syncroot = new Object();
		private static volatile TeethCodes m_binstance;

		public static TeethCodes Instance
		{
			get
			{
				// Once a wrapper exists, this check lets callers skip the lock. Inside the lock,
				// only the data is checked again before a wrapper is built.
				if (m_binstance == null)
				{
					bool lockTaken = false;
					try
					{
						Monitor.Enter(m_syncroot, ref lockTaken);
						if (m_instance == null)
						{
							m_instance = new TeethCodesData();
							// m_instance is assigned before Initialize runs. If the file is
							// missing or unreadable, the exception leaves Instance, but the next
							// call finds m_instance set, skips loading, and lookups then return
							// null because data was never filled.
							m_instance.Initialize();
						}
						m_binstance = new TeethCodes(m_instance);
					}
					finally
					{
						if (lockTaken)
						{
							Monitor.Exit(m_syncroot);
						}
					}
				}

				return m_binstance;
			}
		}

		public TeethCodes()
		{
		}

		private TeethCodes(TeethCodesData data)
		{
			// Writes the static field, so it rebinds the data seen by every TeethCodes object.
			m_instance = data;
		}

		~TeethCodes()
		{
		}

		public void Dispose()
		{
			GC.SuppressFinalize(this);
		}

		public void Save()
		{
			// When nothing has been loaded, a new empty data object is created, and its Save
			// writes the fixed table regardless.
			if (m_instance == null)
				m_instance = new TeethCodesData();

			m_instance.Save();

		}

		public object Item(object key)
		{
			return (m_instance.Item(key));
		}

		/// <summary>
		/// IndexerName makes the indexer appear as Code in metadata for other .NET languages; it is
		/// read-only.
		/// </summary>
		[System.Runtime.CompilerServices.IndexerName("Code")]
		public object this[object key]
		{
			get { return Item(key); }
		}
	}

	[Serializable]
	internal class TeethCodesData : DOImplementor, IDisposable, ISerializable
	{
		Hashtable		data;
		private static object m_syncroot = new Object();
		
#region Constructor & Destructor

		public TeethCodesData()
		{
		}

		/// <summary>
		/// The deserialization constructor reads back only the "data" entry written by
		/// GetObjectData.
		/// </summary>
		public TeethCodesData(SerializationInfo info, StreamingContext context)
		{
			data = (Hashtable)info.GetValue("data", typeof(Hashtable));
		}

		~TeethCodesData()
		{
		}

#endregion
		public void Dispose()
		{
			GC.SuppressFinalize(this);
		}
		
		public void Initialize()
		{
			FileStream fsSaveIt = new FileStream(GetInstallDir() + "TeethCodes.dat", 
				FileMode.Open);
			BinaryFormatter formatter = new BinaryFormatter();
			try
			{
				// The file holds a BinaryFormatter-serialized Hashtable keyed by
				// ERallatoToothNumber.
				data =(Hashtable)formatter.Deserialize(fsSaveIt);
			}
			catch(SerializationException se)
			{
				throw se;
			}
			finally
			{
				fsSaveIt.Close();
			}
		}
		
		public override void Save()
		{
			// Discards whatever was loaded and rebuilds the table: for each n from 1 to 52, key
			// (ERallatoToothNumber)n maps to boxed int n, for example key 5 maps to 5. A repeated
			// key would make Add throw ArgumentException.
			data =new Hashtable();
			
			data.Add((ERallatoToothNumber)     1, 1);
			data.Add((ERallatoToothNumber)     2, 2);
			data.Add((ERallatoToothNumber)     3, 3);
			data.Add((ERallatoToothNumber)     4, 4);
			data.Add((ERallatoToothNumber)     5, 5);
			data.Add((ERallatoToothNumber)     6, 6);
			data.Add((ERallatoToothNumber)     7, 7);
			data.Add((ERallatoToothNumber)     8, 8);
			data.Add((ERallatoToothNumber)     9, 9);
			data.Add((ERallatoToothNumber)    10, 10);
			
			data.Add((ERallatoToothNumber)    11, 11);
			data.Add((ERallatoToothNumber)    12, 12);
			data.Add((ERallatoToothNumber)    13, 13);
			data.Add((ERallatoToothNumber)    14, 14);
			data.Add((ERallatoToothNumber)    15, 15);
			data.Add((ERallatoToothNumber)    16, 16);
			data.Add((ERallatoToothNumber)    17, 17);
			data.Add((ERallatoToothNumber)    18, 18);
			data.Add((ERallatoToothNumber)    19, 19);
			data.Add((ERallatoToothNumber)    20, 20);
			
			data.Add((ERallatoToothNumber)    21, 21);
			data.Add((ERallatoToothNumber)    22, 22);
			data.Add((ERallatoToothNumber)    23, 23);
			data.Add((ERallatoToothNumber)    24, 24);
			data.Add((ERallatoToothNumber)    25, 25);
			data.Add((ERallatoToothNumber)    26, 26);
			data.Add((ERallatoToothNumber)    27, 27);
			data.Add((ERallatoToothNumber)    28, 28);
			data.Add((ERallatoToothNumber)    29, 29);
			data.Add((ERallatoToothNumber)    30, 30);
			
			data.Add((ERallatoToothNumber)    31, 31);
			data.Add((ERallatoToothNumber)    32, 32);
			data.Add((ERallatoToothNumber)    33, 33);
			data.Add((ERallatoToothNumber)    34, 34);
			data.Add((ERallatoToothNumber)    35, 35);
			data.Add((ERallatoToothNumber)    36, 36);
			data.Add((ERallatoToothNumber)    37, 37);
			data.Add((ERallatoToothNumber)    38, 38);
			data.Add((ERallatoToothNumber)    39, 39);
			data.Add((ERallatoToothNumber)    40, 40);
			
			data.Add((ERallatoToothNumber)    41, 41);
			data.Add((ERallatoToothNumber)    42, 42);
			data.Add((ERallatoToothNumber)    43, 43);
			data.Add((ERallatoToothNumber)    44, 44);
			data.Add((ERallatoToothNumber)    45, 45);
			data.Add((ERallatoToothNumber)    46, 46);
			data.Add((ERallatoToothNumber)    47, 47);
			data.Add((ERallatoToothNumber)    48, 48);
			data.Add((ERallatoToothNumber)    49, 49);
			data.Add((ERallatoToothNumber)    50, 50);
			
			data.Add((ERallatoToothNumber)    51, 51);
			data.Add((ERallatoToothNumber)    52, 52);
			
			
			// FileMode.Create truncates an existing TeethCodes.dat or creates a new one. The
			// stream is closed in finally even when serialization fails.
			FileStream fsSaveIt = new FileStream(GetInstallDir() + "TeethCodes.dat", 
				FileMode.Create);
			BinaryFormatter formatter = new BinaryFormatter();
			try
			{
				formatter.Serialize(fsSaveIt, data);
			}
			catch(SerializationException se)
			{
				throw se;
			}
			finally
			{
				fsSaveIt.Close();
			}
		}
		
		/// <summary>
		/// Lookups are by boxed ERallatoToothNumber key; a plain int key does not match an enum
		/// key in the Hashtable.
		/// </summary>
		public override object Item(object key)
		{
			if (this.data != null)
				return this.data[key];
							
			return null;
		}

		public override void GetObjectData (SerializationInfo info, StreamingContext context)
		{
			// Base data is added first, then the table under the key "data", which the
			// deserialization constructor expects.
			base.GetObjectData(info, context);
			info.AddValue("data", data);
		}
	}
}
