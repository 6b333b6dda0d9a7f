using System;
using System.Reflection;

namespace Rallato.Shared.Nondb
{
	/// <summary>
	/// Creates a plug-in object (voice provider, signature-pad device) from an assembly file by the
	/// full name of an interface its class implements.
	/// </summary>
	public class InstanceCreator
	{
		private InstanceCreator()
		{
		}

		/// <summary>
		/// Returns an instance of the first public class in the file that implements the interface,
		/// built with the given constructor arguments, or null when there is none or loading fails.
		/// </summary>
		public static object CreateObjectInstance(string interfaceName, string assemblyFileName, params object[] args)
		{
			try
			{
				foreach (Type type in Assembly.LoadFrom(assemblyFileName).GetExportedTypes())
				{
					if (type.IsClass && !type.IsAbstract &&
						type.FindInterfaces(new TypeFilter(SignatureDevice.MyInterfaceFilter), interfaceName).Length > 0)
						return Activator.CreateInstance(type, args);
				}
			}
			catch (Exception e)
			{
				System.Console.WriteLine("Error loading " + assemblyFileName + " : " + e.Message);
			}
			return null;
		}
	}
}
