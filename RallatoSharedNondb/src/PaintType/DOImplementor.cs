using System;
using System.Runtime.Serialization;

namespace Rallato.Shared.Nondb.PaintType
{
	/// <summary>
	/// Base of the code-table data classes: each keeps one table that Save writes to a file in the
	/// install folder and Item reads by key.
	/// </summary>
	[Serializable]
	public abstract class DOImplementor
	{
		public abstract void Save();

		public abstract object Item(object key);

		public virtual void GetObjectData(SerializationInfo info, StreamingContext context)
		{
		}

		/// <summary>
		/// The host's exe folder, where the code-table files lie.
		/// </summary>
		protected string GetInstallDir()
		{
			return RegFuncs.GetPelneroExePath();
		}
	}
}
