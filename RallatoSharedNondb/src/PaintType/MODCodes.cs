/*
 * Gives process-wide access to one static MODCodesData table, built and initialized under a lock
 * on the first read of Instance. Every MODCodes object, however constructed, reads and saves that
 * same shared table.
 */
using System;

namespace Rallato.Shared.Nondb.PaintType
{
	/// <summary>
	/// Process-wide access to the surface mask code table (MODCodes.dat), as TeethCodes and
	/// PaintTypeCodes are for theirs.
	/// </summary>
	public class MODCodes : IDisposable
	{
		private static volatile MODCodesData m_instance;
		private static volatile MODCodes m_binstance;
		private static object m_syncroot = new object();

		public static MODCodes Instance
		{
			get
			{
				if (null == m_binstance)
				{
					lock (m_syncroot)
					{
						// Checked again inside the lock so that threads racing past the outer
						// check initialize the table only once.
						if (null == m_instance)
						{
							m_instance = new MODCodesData();
							m_instance.Initialize();
						}

						m_binstance = new MODCodes(m_instance);
					}
				}

				return m_binstance;
			}
		}

		public MODCodes()
		{
		}

		private MODCodes(MODCodesData data)
		{
			m_instance = data;
		}

		public void Dispose()
		{
			GC.SuppressFinalize(this);
		}

		public void Save()
		{
			if (m_instance == null)
			{
				// Created here without Initialize, unlike in Instance.
				m_instance = new MODCodesData();
			}

			m_instance.Save();
		}

		public object Item(object key)
		{
			// Reads the static table, so it needs Instance or Save to have set it first.
			return m_instance.Item(key);
		}

		[System.Runtime.CompilerServices.IndexerName("Code")]
		public object this[object key]
		{
			get { return Item(key); }
		}
	}
}
