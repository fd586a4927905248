/*
 * Builds, caches and loads a compiled helper library, then forwards calls to it through
 * reflection. On first use of the class, the static constructor decides whether the library on
 * disk must be rebuilt from a text template. If so, it fills the template's placeholders, compiles
 * the result with the CodeDom C# compiler and writes it to disk, then loads the library. The
 * loaded type's four methods and one instance of it are kept in static fields shared by every
 * object of this class, so the public instance methods only invoke them.
 */
using System;
using System.Reflection;
using System.IO;
using System.Windows.Forms;

namespace Subassembly
{
	class barieraSP06n
	{
		#region Fields

		/// <summary>
		/// Created once by InitializeMethods, this is the target that every public method below
		/// invokes its MethodInfo on.
		/// </summary>
		private static object _subassemblyProxy = null;
		private static MethodInfo _DrawMethod = null;
		private static MethodInfo _GetLogicalNamesMethod = null;
		private static MethodInfo _GetInputParametersMethod = null;
		private static MethodInfo _GetOutputParametersMethod = null;

		#endregion

		#region Class Constructor and Initializers

		/// <summary>
		/// Runs once before the class is first used; any exception thrown here reaches callers as a
		/// TypeInitializationException.
		/// </summary>
		static barieraSP06n()
		{
			// Compile proxy class
			string currentDirectory = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
			// The compiled library sits beside this assembly, while the template is read from the
			// running executable's folder, and the two folders can differ.
			string dynamicDLLFile = Path.Combine(currentDirectory, "0d83b92c212543c7a3e3507e91527505_Proxy.dll");
			string dynamicDLLTemplateFile = Path.GetDirectoryName(Application.ExecutablePath);
			dynamicDLLTemplateFile = Path.Combine(dynamicDLLTemplateFile, "ProxyDllTemplate.tpl");

			bool needToRegenerateProxyDLL = false;

			// A rebuild is needed when the library is missing or the template was written after
			// it, for example when the library's write time is earlier than the template's.
			if (!File.Exists(dynamicDLLFile))
				needToRegenerateProxyDLL = true;
			else if (File.Exists(dynamicDLLTemplateFile))
			{
				DateTime dllTimeStamp = File.GetLastWriteTime(dynamicDLLFile);
				DateTime templateTimeStamp = File.GetLastWriteTime(dynamicDLLTemplateFile);

				if (dllTimeStamp < templateTimeStamp)
					needToRegenerateProxyDLL = true;
			}
			// If the DLL already exists and there is no template available, just use the existing DLL.

			// Re-generate Proxy DLL
			if (needToRegenerateProxyDLL)
			{
				string dllTemplateString = File.ReadAllText(dynamicDLLTemplateFile);
				// The placeholders are filled with this class name so that the compiled type
				// matches the name InitializeMethods looks up.
				string proxyCode = dllTemplateString.Replace("%SubassemblyClassName_Proxy%", "barieraSP06n");
				proxyCode = proxyCode.Replace("%XamlFileName_Proxy%", "0d83b92c212543c7a3e3507e91527505");
				proxyCode = proxyCode.Replace("%Version_Proxy%", "13.2.707.0");

				// Set reference
				string winFormsAssemblyReference = "System.Windows.Forms.dll";
				string csharpAssemblyReference = "Microsoft.CSharp.dll";
				string dotNetAssemblyReference = "System.dll";
				string[] assembliesReferenced = {
					winFormsAssemblyReference,
					csharpAssemblyReference,
					dotNetAssemblyReference
				};

				// The old library is removed before compiling so the output path can be written
				// fresh.
				if (File.Exists(dynamicDLLFile))
					File.Delete(dynamicDLLFile);

				CompileCodes(proxyCode, assembliesReferenced, dynamicDLLFile);
			}

			// Get Assembly Methods
			InitializeMethods(dynamicDLLFile);
		}

		private static void InitializeMethods(string dllFile)
		{
			try
			{
				Assembly asmDynamic = Assembly.LoadFrom(dllFile);
				// Passing true makes a missing type throw here, and the catch below wraps it with
				// the original as the inner exception.
				Type classType = asmDynamic.GetType("Autodesk.SubassemblyComposer.CivilRuntime.barieraSP06n", true);

				// GetMethod returns null when no public method has that name, so the matching
				// Invoke call would then fail.
				_DrawMethod = classType.GetMethod("Draw");
				_GetLogicalNamesMethod = classType.GetMethod("GetLogicalNames");
				_GetInputParametersMethod = classType.GetMethod("GetInputParameters");
				_GetOutputParametersMethod = classType.GetMethod("GetOutputParameters");

				_subassemblyProxy = System.Activator.CreateInstance(classType);
			}
			catch (Exception ex)
			{
				throw new ApplicationException("Failed to load the proxy library!", ex);
			}
		}

		private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
		{
			// Set compiler parameters.
			var cp = new System.CodeDom.Compiler.CompilerParameters(assembliesReferenced, outputDLLPath, true);
			// The constructor's true argument requests debug information, and the library is
			// written to outputDLLPath.
			cp.GenerateExecutable = false;

			// Compile assembly
			using (var codeProvider = new Microsoft.CSharp.CSharpCodeProvider())
			{
				var compilerResults = codeProvider.CompileAssemblyFromSource(cp, sourceCodes);
				if (compilerResults.Errors.HasErrors)
				{
					// Each compiler error is appended on its own line to the exception message.
					string errors = string.Empty;
					foreach (System.CodeDom.Compiler.CompilerError error in compilerResults.Errors)
						errors += Environment.NewLine + error.ToString();
					throw new System.ApplicationException("Failed to compile assembly from source!" + errors);
				}
			}
		}
		#endregion

		#region Invoke Methods

		/// <summary>
		/// Called with no arguments, and any return value is discarded.
		/// </summary>
		public void Draw()
		{
			_DrawMethod.Invoke(_subassemblyProxy, null);
		}

		public void GetLogicalNames()
		{
			_GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
		}

		public void GetOutputParameters()
		{
			_GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
		}

		public void GetInputParameters()
		{
			_GetInputParametersMethod.Invoke(_subassemblyProxy, null);
		}
		#endregion
	}
}
