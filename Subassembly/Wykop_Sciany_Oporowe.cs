/*
 * Keeps a generated proxy library beside this assembly and loads it by reflection. The library is
 * compiled from a text template found beside the host program when the library is missing or older
 * than that template. The static constructor does this once for the type, before any instance
 * member runs, and fills the static fields. The public methods only forward to the loaded proxy
 * object. Placeholders in the template are filled with fixed values before compiling.
 */
using System;
using System.Text;
using System.Reflection;
using System.IO;
using System.Windows.Forms;
using System.CodeDom.Compiler;
using Microsoft.CSharp;

namespace Subassembly
{
    internal class Wykop_Sciany_Oporowe 
    {
        /// <summary>
        /// Static, so all instances of this class share one proxy object and one set of looked-up
        /// methods.
        /// </summary>
        private static object _subassemblyProxy;
        private static MethodInfo _DrawMethod;
        private static MethodInfo _GetLogicalNamesMethod;
        private static MethodInfo _GetInputParametersMethod;
        private static MethodInfo _GetOutputParametersMethod;

        static Wykop_Sciany_Oporowe()
        {
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;
            // Check if the dll is up-to-date
            string assemblyDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            // The library sits beside this assembly, while the template below sits beside the host
            // executable, so the two can be in different folders.
            string dllPath = Path.Combine(assemblyDir, "b77aa012e9574e9e96e3fcf33bea9fff_Proxy.dll");
            string exeDir = Path.GetDirectoryName(Application.ExecutablePath);
            string codeTemplatePath = Path.Combine(exeDir, "ProxyDllTemplate.tpl");
            bool bCompile = false;

            // With neither file present, the compile branch runs and reading the missing template
            // throws, which fails the type initializer.
            if (!File.Exists(dllPath))
                bCompile = true;
            else if (File.Exists(codeTemplatePath))
            {
                DateTime dllDate = File.GetLastWriteTime(dllPath);
                DateTime codeTemplateDate = File.GetLastWriteTime(codeTemplatePath);
                // Only a strictly newer template forces a rebuild; equal write times keep the
                // existing library.
                if (dllDate < codeTemplateDate)
                    bCompile = true;
            }
            else
            {
                // A library with no template beside the program is loaded as is.
                InitializeMethods(dllPath);
                return;
            }

            if(bCompile)
            {
                string sourceCode = File.ReadAllText(codeTemplatePath);
                // Each Replace swaps every occurrence of its placeholder; a placeholder absent
                // from the template leaves the text unchanged.
                sourceCode = sourceCode.Replace("%SubassemblyClassName_Proxy%", "Wykop_Sciany_Oporowe");
                sourceCode = sourceCode.Replace("%XamlFileName_Proxy%", "b77aa012e9574e9e96e3fcf33bea9fff");
                sourceCode = sourceCode.Replace("%Version_Proxy%", "13.4.1385.0");
                string[] assembliesReferenced = { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };

                // The stale library is removed first so the compiler writes a fresh file.
                if (File.Exists(dllPath))
                    File.Delete(dllPath);
                CompileCodes(sourceCode, assembliesReferenced, dllPath);
            }
            InitializeMethods(dllPath);
        }
        
        private static void InitializeMethods(string dllFile)
        {
            // Any load or lookup failure is thrown on with its cause here, not later in the
            // forwarders.
            try
            {
                Assembly proxyAssembly = Assembly.LoadFrom(dllFile);
                // Passing true makes a missing type throw rather than return null.
                Type proxyType = proxyAssembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Wykop_Sciany_Oporowe", true);
                _DrawMethod = proxyType.GetMethod("Draw");
                _GetLogicalNamesMethod = proxyType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = proxyType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = proxyType.GetMethod("GetOutputParameters");
                // Activator needs a public parameterless constructor on the proxy type.
                _subassemblyProxy = Activator.CreateInstance(proxyType);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy library!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument asks for debug information; setting GenerateExecutable to false
            // makes the output a library.
            CompilerParameters compileParams = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            compileParams.GenerateExecutable = false;
            using (CSharpCodeProvider compiler = new CSharpCodeProvider())
            {
                CompilerResults compileResult = compiler.CompileAssemblyFromSource(compileParams, sourceCodes);
                if (compileResult.Errors.HasErrors)
                {
                    StringBuilder errors = new StringBuilder();
                    foreach (CompilerError error in compileResult.Errors)
                        errors.AppendLine(error.ToString());
                    // Each compiler error is one line, appended directly after the message text.
                    throw new ApplicationException("Failed to compile assembly from source!" + errors.ToString());
                }
            }
        }

        public void Draw()
        {
            // Null arguments mean the proxy's Draw is called with no parameters; any return value
            // is discarded, and an exception raised inside it arrives wrapped in a
            // TargetInvocationException.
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
