using System;
using System.IO;
using System.Reflection;
using System.CodeDom.Compiler;
using System.Windows.Forms;
using Microsoft.CSharp;

namespace Subassembly
{
	internal class Obrzeze6x20x100
	{
		/// <summary>
		/// One shared instance serves every Obrzeze6x20x100 object; it stays null when loading or
		/// instantiating the compiled type fails.
		/// </summary>
		static object _subassemblyProxy;
		static MethodInfo _DrawMethod;
		static MethodInfo _GetLogicalNamesMethod;
		static MethodInfo _GetInputParametersMethod;
		static MethodInfo _GetOutputParametersMethod;

		#region Proxy auto-generation and initialization

		// The configuration of proxy generation is not expected to be modifed by users.
		// The code from this point has no dependency on subassemly modeling;
		// it is totally generic and static method-based.
		static Obrzeze6x20x100()
		{
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;

            string assemblyDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string outputDLLFile = Path.Combine(assemblyDirectory, "dc33fef0320847adaf29d14ee477b067_Proxy.dll");
            string applicationDirectory = Path.GetDirectoryName(Application.ExecutablePath);
            string proxyTemplateFile = Path.Combine(applicationDirectory, "ProxyDllTemplate.tpl");

            // 1. Determines whether we need to regenerate the proxy dll
            bool tobuild = false;
            // A missing cached DLL forces a build, which then reads the template and throws if the
            // template is absent too.
            if (!File.Exists(outputDLLFile))
            {
                tobuild = true;
            }
            else
            {
                if (File.Exists(proxyTemplateFile))
                {
                    DateTime dllTime = File.GetLastWriteTime(outputDLLFile);
                    DateTime templateTime = File.GetLastWriteTime(proxyTemplateFile);
                    // Rebuild only when the template was written after the cached DLL; equal
                    // timestamps keep the existing DLL.
                    if (dllTime < templateTime)
                    {
                        tobuild = true;
                    }
                }
                // if the template file can't be located, we just will use existing one.
            }

            // build when necessary
            if (tobuild)
            {
                string codes = File.ReadAllText(proxyTemplateFile);
                codes = codes.Replace("%SubassemblyClassName_Proxy%", "Obrzeze6x20x100");
                // Use a simple file name to avoid the length limit of MetaData.ScriptFileName 
                codes = codes.Replace("%XamlFileName_Proxy%", "dc33fef0320847adaf29d14ee477b067");
                codes = codes.Replace("%Version_Proxy%", "13.0.613.0");

                // referenced_assemblies:
                // A classes tree is constructed converted from Xaml file, Xaml file in turn references some dlls. %referenced_assemblies%
                string[] referenced_assemblies = { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll"};

                // Existing cached file can't be overwritten now, it must be deleted first. 
                if (File.Exists(outputDLLFile))
                {
                    // Once deleted, the old DLL is gone even if compilation then fails, so the
                    // next load finds no file.
                    File.Delete(outputDLLFile);
                }
                // A compile error throws ApplicationException out of the static constructor, which
                // surfaces as a TypeInitializationException and leaves this type unusable for the
                // rest of the process.
                CompileCodes(codes, referenced_assemblies, outputDLLFile);
            }

            // initialize methods
            InitializeMethods(outputDLLFile);

        }

        /// <summary>
        /// Every failure here is thrown on with its cause, rather than leaving the method fields
        /// null for the public methods to throw NullReferenceException when called.
        /// </summary>
        static void InitializeMethods(string dllFile)
        {
            try
            {
                Assembly assembly = Assembly.LoadFrom(dllFile);
                // better to use the full type name, including namespace
                Type t = assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Obrzeze6x20x100", true);
                _DrawMethod = t.GetMethod("Draw");
                _GetLogicalNamesMethod = t.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = t.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = t.GetMethod("GetOutputParameters");
                // Created last, so the instance exists only when all four lookups ran; GetMethod
                // may still return null for a method the type lacks.
                _subassemblyProxy = Activator.CreateInstance(t);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy library!", ex);
            }
        }

        static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument asks for debug information to be generated along with the DLL.
            CompilerParameters compilerParameters = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            compilerParameters.GenerateExecutable = false;

            using (CSharpCodeProvider csc = new CSharpCodeProvider())
            {
                CompilerResults compilerResults = csc.CompileAssemblyFromSource(compilerParameters, sourceCodes);

                if (compilerResults.Errors.HasErrors)
                {
                    string errors = string.Empty;
                    foreach (CompilerError error in compilerResults.Errors)
                        errors += Environment.NewLine + error.ToString();
                    throw new ApplicationException("Failed to compile assembly from source!" + errors);
                }
            }
        }

        #endregion


		#region Public methods

		/// <summary>
		/// Forwards with no arguments; whatever the proxy returns is discarded.
		/// </summary>
		public void Draw()
		{
			_DrawMethod.Invoke(_subassemblyProxy,null);
		}


		public void GetLogicalNames()
		{
			_GetLogicalNamesMethod.Invoke(_subassemblyProxy,null);
		}


		public void GetOutputParameters()
		{
			_GetOutputParametersMethod.Invoke(_subassemblyProxy,null);
		}


		public void GetInputParameters()
		{
			_GetInputParametersMethod.Invoke(_subassemblyProxy,null);
		}
		#endregion
	}
}
