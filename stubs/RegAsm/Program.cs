// Stand-in for regasm.exe, which Mono lacks: for the assembly at the given path it registers each
// public class that carries a GuidAttribute for COM, as HKEY_CLASSES_ROOT\CLSID\{guid} with the
// class's full name as default value.
using System;
using System.Reflection;
using System.Runtime.InteropServices;
using Microsoft.Win32;

namespace RegAsm
{
	class Program
	{
		static void Main(string[] args)
		{
			foreach (Type type in Assembly.LoadFrom(args[0]).GetExportedTypes())
			{
				if (type.IsClass && Attribute.IsDefined(type, typeof(GuidAttribute)))
				{
					RegistryKey rkClass = Registry.ClassesRoot.CreateSubKey("CLSID\\{" + type.GUID + "}");
					rkClass.SetValue("", type.FullName);
					rkClass.Close();
					Console.WriteLine("Registered " + type.FullName + " as {" + type.GUID + "}");
				}
			}
		}
	}
}
