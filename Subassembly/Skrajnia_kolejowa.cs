/*
 * On first use of the class, builds a helper library next to the running assembly from a source
 * template in the application's folder, loads it, and forwards four public calls to it by
 * reflection. The static constructor compiles the library when it is absent or older than the
 * template. If the library exists but the template does not, it loads the library as it is.
 * InitializeMethods then stores the four looked-up methods and one shared instance in static
 * fields, so every Skrajnia_kolejowa object forwards to the same proxy object.
 */
using System;
using System.CodeDom.Compiler;
using System.IO;
using System.Reflection;
using Microsoft.CSharp;

namespace Subassembly
{
	internal class Skrajnia_kolejowa
	{
		/// <summary>
		/// The one proxy instance that every object of this class calls into; it is set only by
		/// InitializeMethods.
		/// </summary>
		private static object _subassemblyProxy;
		private static MethodInfo _DrawMethod;
		private static MethodInfo _GetLogicalNamesMethod;
		private static MethodInfo _GetInputParametersMethod;
		private static MethodInfo _GetOutputParametersMethod;

		static Skrajnia_kolejowa()
		{
			_subassemblyProxy = null;
			_DrawMethod = null;
			_GetLogicalNamesMethod = null;
			_GetInputParametersMethod = null;
			_GetOutputParametersMethod = null;

			string assemblyDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
			string proxyDllPath = Path.Combine(assemblyDirectory, "58f026d452724adf99805d66037708b8_Proxy.dll");
			string applicationDirectory = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
			string templatePath = Path.Combine(applicationDirectory, "ProxyDllTemplate.tpl");

			bool needsCompile = false;
			if (!File.Exists(proxyDllPath))
			{
				needsCompile = true;
			}
			else if (File.Exists(templatePath))
			{
				DateTime proxyWriteTime = File.GetLastWriteTime(proxyDllPath);
				DateTime templateWriteTime = File.GetLastWriteTime(templatePath);
				// If the library was written before the template's last change, the template is
				// newer, so the library is rebuilt.
				if (proxyWriteTime < templateWriteTime)
					needsCompile = true;
			}
			else
			{
				// When the library exists but the template does not, the library is loaded as is.
				InitializeMethods(proxyDllPath);
				return;
			}

			if (needsCompile)
			{
				string template = File.ReadAllText(templatePath);
				// The three placeholders in the template are filled with fixed class-name,
				// file-name and version text before compiling.
				string source = template.Replace("%SubassemblyClassName_Proxy%", "Skrajnia_kolejowa");
				source = source.Replace("%XamlFileName_Proxy%", "58f026d452724adf99805d66037708b8");
				source = source.Replace("%Version_Proxy%", "13.4.1358.0");
				string[] references = new string[]
				{
					"System.Windows.Forms.dll",
					"Microsoft.CSharp.dll",
					"System.dll"
				};
				if (File.Exists(proxyDllPath))
					File.Delete(proxyDllPath);
				CompileCodes(source, references, proxyDllPath);
			}
			InitializeMethods(proxyDllPath);
		}

		private static void InitializeMethods(string dllFile)
		{
			try
			{
				Assembly proxyAssembly = Assembly.LoadFrom(dllFile);
				// Passing true makes a missing type throw, so control jumps to the catch below.
				Type proxyType = proxyAssembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Skrajnia_kolejowa", true);
				_DrawMethod = proxyType.GetMethod("Draw");
				_GetLogicalNamesMethod = proxyType.GetMethod("GetLogicalNames");
				_GetInputParametersMethod = proxyType.GetMethod("GetInputParameters");
				_GetOutputParametersMethod = proxyType.GetMethod("GetOutputParameters");
				_subassemblyProxy = Activator.CreateInstance(proxyType);
			}
			catch (Exception ex)
			{
				// Any load, lookup or construction failure is wrapped with the cause kept as the
				// inner exception. Because this runs inside the static constructor, callers
				// receive it as a TypeInitializationException.
				throw new ApplicationException("Failed to load the proxy library!", ex);
			}
		}

		private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
		{
			// The third argument requests debug information, and GenerateExecutable set to false
			// makes the output a library.
			CompilerParameters parameters = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
			parameters.GenerateExecutable = false;
			using (CSharpCodeProvider provider = new CSharpCodeProvider())
			{
				CompilerResults results = provider.CompileAssemblyFromSource(parameters, sourceCodes);
				if (results.Errors.HasErrors)
				{
					string errors = string.Empty;
					// Each compiler error is added on its own line, so the thrown message lists
					// all of them.
					foreach (CompilerError error in results.Errors)
						errors += Environment.NewLine + error.ToString();
					throw new ApplicationException("Failed to compile assembly from source!" + errors);
				}
			}
		}

		public void Draw()
		{
			// This call passes no arguments and discards the result. If the proxy type has no
			// public Draw, GetMethod returned null, and this line throws.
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
	}
}
