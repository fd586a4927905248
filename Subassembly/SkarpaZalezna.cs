/*
 * Builds a helper library from a template file, loads it and forwards calls to it through
 * reflection. The static constructor runs once before any use of the class: it picks the library
 * beside this assembly, recompiles it from the template beside the executable when needed, then
 * loads it. InitializeMethods caches four MethodInfo objects and one proxy instance in static
 * fields shared by every object. The public methods invoke those cached methods with no arguments
 * and discard any result.
 */
using System;
using System.Windows.Forms;
using System.IO;
using Microsoft.CSharp;
using System.Reflection;
using System.CodeDom.Compiler;

namespace Subassembly
{
    class SkarpaZalezna
    {
       /// <summary>
       /// One proxy object created by InitializeMethods and used by every SkarpaZalezna instance.
       /// </summary>
       static object _subassemblyProxy;
       /// <summary>
       /// Each MethodInfo is found by name alone, so the proxy type must have a single public
       /// method with that name.
       /// </summary>
       static MethodInfo _DrawMethod;
       static MethodInfo _GetLogicalNamesMethod;
       static MethodInfo _GetInputParametersMethod;
       static MethodInfo _GetOutputParametersMethod;

       static SkarpaZalezna ()
        {
            // The library sits in this assembly's folder, while the template is read from the
            // executable's folder, and the two can differ.
            string curAssemblyFolder = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
            string dllFile = Path.Combine(curAssemblyFolder, "f9ad20bfcd0141ab8e9bb6f77e1cae1d_Proxy.dll");
            string exeFolder = Path.GetDirectoryName(Application.ExecutablePath);
            string codeTpl = Path.Combine(exeFolder, "ProxyDllTemplate.tpl");

            bool needToCompile = false;
            // Rebuild when the helper library is missing or older than the template; if the
            // library exists but the template does not, load it as is and return.
            if (!File.Exists(dllFile))
                needToCompile = true;
            else if (File.Exists(codeTpl))
            {
                DateTime dllWriteTime = File.GetLastWriteTime(dllFile);
                DateTime codeTplWriteTime = File.GetLastWriteTime(codeTpl);
                // A library written before the template's last edit is rebuilt.
                if (dllWriteTime < codeTplWriteTime)
                    needToCompile = true;
            }
            else
            {
                InitializeMethods(dllFile);
                return;
            }

            if (needToCompile)
            {
                // If neither the library nor the template exists, this read throws and the static
                // constructor fails.
                string codeTplContent = File.ReadAllText(codeTpl);
                // Each placeholder is swapped by plain text replacement, so every occurrence in
                // the template changes.
                string classCodes = codeTplContent.Replace("%SubassemblyClassName_Proxy%", "SkarpaZalezna");
                classCodes = classCodes.Replace("%XamlFileName_Proxy%", "f9ad20bfcd0141ab8e9bb6f77e1cae1d");
                classCodes = classCodes.Replace("%Version_Proxy%", "13.4.1358.0");
                string[] assembliesReferenced = {"System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll"};

                // The old library is deleted first, so a failed compile leaves no file and the
                // next start tries to compile again.
                if (File.Exists(dllFile))
                    File.Delete(dllFile);
                CompileCodes(classCodes, assembliesReferenced, dllFile);
            }

            InitializeMethods(dllFile);
         }

        private static void InitializeMethods (string dllFile)
        {
            // Any load, lookup or construction error is thrown on with its cause here, not later
            // by the forwarding methods on Invoke.
            try
            {
                Assembly proxyAssembly = System.Reflection.Assembly.LoadFrom(dllFile);
                // Passing true makes a missing type throw here, and the catch below wraps that
                // error.
                Type proxyType = proxyAssembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.SkarpaZalezna", true);

                _DrawMethod = proxyType.GetMethod("Draw");
                _GetLogicalNamesMethod = proxyType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = proxyType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = proxyType.GetMethod("GetOutputParameters");

                _subassemblyProxy = Activator.CreateInstance(proxyType);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy library!", ex);
            }
        }

        private static void CompileCodes (string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The final true asks for debug information, and the output goes straight to the
            // library path.
            CompilerParameters cps = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            cps.GenerateExecutable = false;
            using (CSharpCodeProvider codeProvider = new CSharpCodeProvider())
            {
                CompilerResults cr = codeProvider.CompileAssemblyFromSource(cps, sourceCodes);
                if (cr.Errors.HasErrors)
                {
                    string errors = string.Empty;
                    // Every compiler error is put on its own line after the message, so all
                    // failures are shown at once.
                    foreach (CompilerError error in cr.Errors)
                        errors += Environment.NewLine + error.ToString();
                    throw new ApplicationException("Failed to compile assembly from source!" + errors);
                }
            }
        }

        /// <summary>
        /// Any exception raised inside the proxy method reaches the caller wrapped in a
        /// TargetInvocationException.
        /// </summary>
        public void Draw ()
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
    }
}
