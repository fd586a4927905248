/*
 * Builds a proxy DLL from a template when needed, or reuses the existing one, the first time the
 * class is used, and then forwards calls to it by reflection. The static constructor compares the
 * DLL next to this assembly with a template in the application folder. When a build is needed, it
 * fills the template's placeholders and compiles the result with the C# code provider. It then
 * loads the DLL, looks up four methods by name and creates one proxy instance that every instance
 * of this class shares.
 */
using System;
using System.Reflection;
using System.Windows.Forms;
using System.IO;
using System.CodeDom.Compiler;
using Microsoft.CSharp;

namespace Subassembly
{
	internal class Kraweznik12x25x100
	{
		/// <summary>
		/// Set only by InitializeMethods; every forwarding method invokes against this one object.
		/// </summary>
		private static Object _subassemblyProxy = null;
		
		private static MethodInfo _DrawMethod = null;
		
		private static MethodInfo _GetLogicalNamesMethod = null;
		
		private static MethodInfo _GetInputParametersMethod = null;
		
		private static MethodInfo _GetOutputParametersMethod = null;

		/// <summary>
		/// Runs once per process; if the proxy DLL exists but the template does not, the existing
		/// DLL is loaded as is.
		/// </summary>
		static Kraweznik12x25x100()
		{
			string assemblyPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
			string dllFile = System.IO.Path.Combine(assemblyPath, "cf73f5b161bc4c51803d87fb34d5860e_Proxy.dll");
			
			string applicationPath = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
			string templateFile = System.IO.Path.Combine(applicationPath, "ProxyDllTemplate.tpl");
			
			
			bool needsRecompile = false;
			// If both files are missing, reading the template throws and the type fails to
			// initialize.
			if (!System.IO.File.Exists(dllFile))
				needsRecompile = true;
			
			else
			{
				// recompile if the template is newer than the proxy dll
				if (System.IO.File.Exists(templateFile))
				{
					DateTime dllDateTime = System.IO.File.GetLastWriteTime(dllFile);
					DateTime templateDateTime = System.IO.File.GetLastWriteTime(templateFile);
					// Only a strictly newer template triggers a rebuild; equal timestamps keep the
					// existing DLL.
					if (dllDateTime < templateDateTime)
						needsRecompile = true;
				}
				else
				{
					// No source file, so nothing to recompile
					InitializeMethods(dllFile);
					return;
				}
			}
			
			if (needsRecompile)
			{
				string proxyCode = System.IO.File.ReadAllText(templateFile);
				// Replace substitutes every occurrence, so these markers must match the template
				// text exactly.
				proxyCode = proxyCode.Replace("%SubassemblyClassName_Proxy%","Kraweznik12x25x100");
				proxyCode = proxyCode.Replace("%XamlFileName_Proxy%","cf73f5b161bc4c51803d87fb34d5860e");
				proxyCode = proxyCode.Replace("%Version_Proxy%","13.0.613.0");
				
				string winFormsAssembly = "System.Windows.Forms.dll";
				string csharpAssembly = "Microsoft.CSharp.dll";
				string systemAssembly = "System.dll";
				string[] assembliesReferenced = 
				{
					winFormsAssembly,
					csharpAssembly,
					systemAssembly
				};
				
				
				// With the old DLL gone, a failed compile leaves no DLL behind, so the next run's
				// existence check forces another build.
				if (System.IO.File.Exists(dllFile))
					System.IO.File.Delete(dllFile);
				
				CompileCodes(proxyCode, assembliesReferenced, dllFile);
			}
			
			InitializeMethods(dllFile);
		}
		
		private static void InitializeMethods(string dllFile)
		{
			// Any load or reflection failure is thrown on with its cause here, rather than by the
			// forwarding methods on first call.
			try
			{
				Assembly asm = Assembly.LoadFrom(dllFile);
				// Passing true makes a missing type throw into the catch instead of returning
				// null.
				Type tp = asm.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Kraweznik12x25x100", true);
				
				
				// A name that is not found leaves its field null, and this only shows up when the
				// matching forwarding method is called.
				_DrawMethod = tp.GetMethod("Draw");
				_GetLogicalNamesMethod = tp.GetMethod("GetLogicalNames");
				_GetInputParametersMethod = tp.GetMethod("GetInputParameters");
				_GetOutputParametersMethod = tp.GetMethod("GetOutputParameters");
				_subassemblyProxy = Activator.CreateInstance(tp);
			}
			catch (Exception ex)
			{
				throw new ApplicationException("Failed to load the proxy library!", ex);
			}
		}
		
		private static void CompileCodes(
			string sourceCodes,
			string[] assembliesReferenced,
			string outputDLLPath)
		{
			// True asks for debug information alongside the DLL written to outputDLLPath.
			CompilerParameters cp = new CompilerParameters(
								assembliesReferenced,
								outputDLLPath,
								true);
			
			cp.GenerateExecutable = false;
			
			
			using (CSharpCodeProvider codeProvider = new CSharpCodeProvider())
			{
				CompilerResults cr = codeProvider.CompileAssemblyFromSource(cp, sourceCodes);
				// HasErrors ignores warnings, but the loop below lists every entry, warnings
				// included.
				if (cr.Errors.HasErrors)
				{
					string errors = string.Empty;
					foreach (CompilerError error in cr.Errors)
						errors += Environment.NewLine + error.ToString();
					throw new ApplicationException("Failed to compile assembly from source!" + errors);
				}
				
			}
		}

		public void Draw()
		{
			// Exceptions raised inside the proxy arrive wrapped in TargetInvocationException, and
			// any return value is discarded.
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
