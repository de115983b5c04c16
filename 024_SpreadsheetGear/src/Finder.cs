using System;
using System.IO;
using System.Reflection;

#region Finder
/// <summary>
/// Finder provides static methods for loading a specific type from a series of assemblies.
/// </summary>
internal class Finder<T> where T : class
{
	internal static readonly Assembly Assembly;
	internal static readonly AssemblyName assemblyName;
	internal static readonly Version version;
	internal static readonly String title;
	internal static readonly String product;

	private Finder()
	{
	}

	/// <summary>
	/// Reads identity data of the assembly that defines T once per T; later loads are checked
	/// against this version and key token.
	/// </summary>
	static Finder()
	{
		Assembly = typeof(T).Assembly;
		assemblyName = new AssemblyName(Assembly.FullName);
		version = assemblyName.Version;

		// A missing title attribute makes Current null and the Title access throw, so a
		// placeholder is kept instead of failing type initialization.
		try
		{
			title = Finder<T>.GetCustomAttribute<AssemblyTitleAttribute>(Assembly).Title;
		}
		catch (Exception ex)
		{
			_ = ex;
			title = "AssemblyTitle???";
		}

		try
		{
			product = Finder<T>.GetCustomAttribute<AssemblyProductAttribute>(Assembly).Product;
		}
		catch (Exception ex)
		{
			_ = ex;
			product = "AssemblyProduct???";
		}
	}

	/// <summary>
	/// Gets the first attribute of the given type from the assembly.
	/// </summary>
	internal static Attribute_type GetCustomAttribute<Attribute_type>(Assembly assembly) where Attribute_type : Attribute
	{
		// Only the first matching attribute is used; with none, Current throws or yields null,
		// which callers catch.
		var iterator = assembly.GetCustomAttributes(typeof(Attribute_type), false).GetEnumerator();
		Debug.Warn(iterator.MoveNext());
		return iterator.Current as Attribute_type;
	}

	/// <summary>
	/// Attempts to find and load a type from a specific assembly.
	/// </summary>
	/// <param name="assemblyname">
	/// The name of the assembly where the type should be found and loaded from.
	/// </param>
	/// <param name="typename">
	/// The full name of the type to find and load.
	/// </param>
	/// <param name="loadme">The way the assembly is located.</param>
	/// <param name="ex">The exception raised while loading, if any.</param>
	/// <returns>
	/// The loaded/found type or null if not found.
	/// </returns>
	internal static T MyFind(String assemblyname, String typename, LoadMe loadme, out Exception ex)
	{
		T type = default(T);
		ex = null;

		try
		{
			Assembly theAssembly = null;

			switch (loadme)
			{
				case LoadMe.VerifyInsideAssembly:
					// Tries the type inside this assembly first; only when absent is the named dll
					// loaded from the same folder.
					type = Assembly.CreateInstance(typename) as T;
					if (type == null)
					{
						String path = Assembly.CodeBase;
						int where = path.LastIndexOf('/');
						if (where >= 0)
							path = path.Substring(0, where + 1);

						theAssembly = Assembly.LoadFrom(path + assemblyname + ".dll");
					}
					break;

				case LoadMe.LoadFromAssemblyNameLoad:
				{
					// Appends this assembly's full name from its first comma, so the requested
					// name carries the same version, culture and key token.
					theAssembly = Assembly.Load(assemblyname + Assembly.FullName.Substring(Assembly.FullName.IndexOf(",")));
					break;
				}

				case LoadMe.LoadFromAssemblyLocation:
				{
					// RelativeSearchPath takes priority when set; a trailing backslash is added so
					// GetDirectoryName in FindAssembly keeps the last folder.
					var baseDirectory = AppDomain.CurrentDomain.RelativeSearchPath ?? AppDomain.CurrentDomain.BaseDirectory;
					if (!baseDirectory.EndsWith(@"\"))
						baseDirectory += @"\";
					// The check is skipped here because the shared CheckAssembly call below runs
					// for every case.
					theAssembly = FindAssembly(baseDirectory, assemblyname, out ex, false);
					break;
				}
			}

			if (theAssembly != null)
			{
				// Every assembly loaded by name or path must match version and key token before
				// any type is created from it.
				theAssembly = Finder<T>.CheckAssembly(theAssembly);
				if (theAssembly != null)
				{
					if (typeof(T) == typeof(SpreadsheetGearAddin))
						type = SpreadsheetGearAddin.CreateInstanceFromType(theAssembly, typename) as T;
					else
						type = theAssembly.CreateInstance(typename) as T;
				}
			}
		}
		catch (Exception e)
		{
			ex = e;
		}

		return type;
	}

	/// <summary>
	/// Attempts to find a specific assembly (NOT in the GAC).
	/// </summary>
	/// <param name="path">
	/// The String that describes the path to an assembly. This file may be in any directory,
	/// but the name must be the same as the assembly.
	/// </param>
	/// <param name="name">The name of the assembly.</param>
	/// <returns>The Assembly or null if not found.</returns>
	internal static Assembly FindAssembly(String path, String name, out Exception ex, bool checkAssembly = true)
	{
		ex = null;
		Assembly assembly = null;

		try
		{
			// GetDirectoryName drops the final segment, so path must end with a separator or name
			// a file in the wanted folder.
			assembly = Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(path), name + ".dll"));

			// Checks that the assembly versions and public key tokens match, to ensure that the
			// correct version of the assembly and the correct signing key are used.
			if (checkAssembly)
				assembly = Finder<T>.CheckAssembly(assembly);
		}
		catch (Exception e)
		{
			ex = e;
			assembly = null;
		}

		return assembly;
	}

	/// <summary>
	/// Checks that the version and public key token of the loaded assembly match this assembly.
	/// We do this to ensure that the correct version of the assembly, and the correct signing
	/// key are used to load the assembly.
	/// </summary>
	static private Assembly CheckAssembly(Assembly assemblyLoaded)
	{
		AssemblyName loadedAssemblyName = new AssemblyName(assemblyLoaded.FullName);

		bool match = true;
		if (assemblyName.Version != loadedAssemblyName.Version)
			match = false;
		else
		{
			byte[] token0 = assemblyName.GetPublicKeyToken();
			byte[] token1 = loadedAssemblyName.GetPublicKeyToken();
			if (token0 == null || token1 == null || token0.Length != token1.Length)
				match = false;
			else
			{
				// Compares every byte; a single difference rejects the assembly.
				for (int i = 0; i < token0.Length; i++)
				{
					if (token0[i] != token1[i])
						match = false;
				}
			}
		}

		if (!match)
			assemblyLoaded = null;

		return assemblyLoaded;
	}
}
#endregion
