/*
 * Builds a proxy assembly from a template source file when needed, compiles it next to the running
 * assembly, then loads it and keeps one proxy instance and four reflected methods in static
 * fields. The dll is rebuilt when it is missing or older than the template; if it exists but the
 * template is missing, the existing dll is loaded as is. Each public instance method forwards to
 * the one shared proxy object, so all Chodnik instances drive the same proxy. Any build or load
 * failure is thrown from the static constructor, so the runtime wraps it in a
 * TypeInitializationException when the type is first used.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.CodeDom.Compiler;
using Microsoft.CSharp;
using System.Reflection;

namespace Subassembly
{
    internal class Chodnik
    {
        /// <summary>
        /// Filled once by the static constructor, which throws if the proxy cannot be built or
        /// loaded.
        /// </summary>
        static object _subassemblyProxy = null;
        /// <summary>
        /// Set by name in InitializeMethods and invoked on _subassemblyProxy by the matching public
        /// wrapper.
        /// </summary>
        static MethodInfo _DrawMethod = null;
        static MethodInfo _GetLogicalNamesMethod = null;
        static MethodInfo _GetInputParametersMethod = null;
        static MethodInfo _GetOutputParametersMethod = null;

        //We will generate a proxy dll at runtime to ensure the parameters match between the subassembly and the dll!
        static Chodnik()
        {
            string myDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

            // The proxy sits beside this assembly, while the template is read from the host
            // executable's folder, so the two may be in different directories.
            string outputDLLPath = Path.Combine(myDir, "8d74e38c5962463f8fa2a6b6ab6d328d_Proxy.dll");

            //First, we need to read from the template and generate the dll
            string installDir = Path.GetDirectoryName(Application.ExecutablePath);
            string templateFilePath = Path.Combine(installDir, "ProxyDllTemplate.tpl");

            bool generateDLL = false;
            
            //a) file doesn't exist
            if (!File.Exists(outputDLLPath))
                generateDLL = true;
            else //exists
            {
                if (File.Exists(templateFilePath))
                {
                    DateTime writeTimeOutputDLL = File.GetLastWriteTime(outputDLLPath);
                    DateTime writeTimeTemplate = File.GetLastWriteTime(templateFilePath);

                    // For example, a dll written before the template's last edit is treated as
                    // stale and rebuilt.
                    if (writeTimeOutputDLL < writeTimeTemplate)
                        generateDLL = true; //b) file is out dated
                }
                else //exists, but template is missing. simply load it
                {
                    // The early return skips compilation entirely, so whatever dll is on disk is
                    // used even if it no longer matches.
                    InitializeMethods(outputDLLPath);
                    return;
                }
            }

            if (generateDLL)
            {
                //Read Input data from Template
                string inputCodes = File.ReadAllText(templateFilePath);

                // Plain string replacement, so every occurrence of each placeholder in the
                // template is substituted.
                inputCodes = inputCodes.Replace("%SubassemblyClassName_Proxy%", "Chodnik");                
                inputCodes = inputCodes.Replace("%XamlFileName_Proxy%", "8d74e38c5962463f8fa2a6b6ab6d328d");
                inputCodes = inputCodes.Replace("%Version_Proxy%", "13.2.707.0");

                //Assemblies referenced
                string assemblyFile_WindowsForms = "System.Windows.Forms.dll";
                string assemblyFile_Csharp = "Microsoft.CSharp.dll";
                string assemblyFile_System = "System.dll";
                string[] assembliesReferenced = new string[] { assemblyFile_WindowsForms, assemblyFile_Csharp, assemblyFile_System };

                // Removing the old dll first means a failed compile below leaves no stale proxy
                // behind to be loaded on the next run.
                if (File.Exists(outputDLLPath))
                    File.Delete(outputDLLPath);

                // Throws on any compile error, so InitializeMethods is only reached with a freshly
                // built dll.
                CompileCodes(inputCodes, assembliesReferenced, outputDLLPath);
            }

            //Finally, Load proxy dll
            InitializeMethods(outputDLLPath);
        }

        private static void InitializeMethods(string dllFile)
        {
            try
            {
                Assembly _assembly = Assembly.LoadFrom(dllFile);
                // Passing true makes GetType throw if the type is absent; the catch turns that
                // into the same ApplicationException as other load failures.
                Type assemblyType = _assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Chodnik", true);

                _DrawMethod = assemblyType.GetMethod("Draw");
                _GetLogicalNamesMethod = assemblyType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = assemblyType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = assemblyType.GetMethod("GetOutputParameters");

                // Created after all four methods are resolved and needs a parameterless
                // constructor on the proxy type.
                _subassemblyProxy = Activator.CreateInstance(assemblyType);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy library!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument asks for debug information alongside the dll at
            // outputDLLPath.
            CompilerParameters parameters = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            parameters.GenerateExecutable = false;

            using (CSharpCodeProvider provider = new CSharpCodeProvider())
            {
                CompilerResults compilerResult = provider.CompileAssemblyFromSource(parameters, sourceCodes);
                // All compiler errors are joined, each on its own line, into a single exception
                // message.
                if (compilerResult.Errors.HasErrors)
                {
                    string errors = string.Empty;
                    foreach (CompilerError error in compilerResult.Errors)
                        errors += Environment.NewLine + error.ToString();
                    throw new ApplicationException("Failed to compile assembly from source!" + errors);
                }
            }
        }

        #region Method
        public void Draw()
        {
            // Called with no arguments and any return value is discarded; the same pattern holds
            // for the three wrappers below.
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
