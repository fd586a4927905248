/*
 * Builds or reuses a proxy library and forwards calls to it by reflection. When the type is first
 * used, the static constructor checks whether the proxy library beside this assembly is missing or
 * older than the template file in the executable's folder. If so, it fills the template's
 * placeholders, compiles the result into that library, and then loads it. Loading finds one type,
 * looks up four parameterless methods by name and creates one shared instance. The public instance
 * methods only invoke those methods on that shared instance.
 */
using System;
using System.IO;
using System.Reflection;
using System.CodeDom.Compiler;
using System.Windows.Forms;
using Microsoft.CSharp;

namespace Subassembly
{
    internal class SciekTrojkatny50x50x20
    {
        /// <summary>
        /// These fields are shared by every instance and are set once by the static constructor,
        /// before any instance method can run.
        /// </summary>
        private static object _subassemblyProxy = null;
        private static MethodInfo _DrawMethod = null;
        private static MethodInfo _GetLogicalNamesMethod = null;
        private static MethodInfo _GetInputParametersMethod = null;
        private static MethodInfo _GetOutputParametersMethod = null;

        static SciekTrojkatny50x50x20()
        {
            string dir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string dllFile = Path.Combine(dir, "f58f521f6c054a9caaff4daaa3020e4c" + "_Proxy.dll");
            string exeDir = Path.GetDirectoryName(Application.ExecutablePath);
            string proxyTemplateFile = Path.Combine(exeDir, "ProxyDllTemplate.tpl");

            // A rebuild happens when the library is missing, or when both files exist and the
            // template was written more recently than the library.
            bool initFromSourceCodesNeeded = false;

            if (!File.Exists(dllFile))
                initFromSourceCodesNeeded = true;
            else
            {
                if (File.Exists(proxyTemplateFile))
                {
                    DateTime dllFileDate = File.GetLastWriteTime(dllFile);
                    DateTime templateFileDate = File.GetLastWriteTime(proxyTemplateFile);
                    // For example, if the template was saved after the library was built, the
                    // library is treated as stale and compiled again.
                    if (dllFileDate < templateFileDate)
                        initFromSourceCodesNeeded = true;
                }
                else
                {
                    // With no template there is nothing to build from, so the existing library is
                    // loaded as is.
                    InitializeMethods(dllFile);
                    return;
                }
            }

            if (initFromSourceCodesNeeded)
            {
                // If neither the library nor the template exists, this read throws, and the type
                // cannot be initialized.
                string templateCodes = File.ReadAllText(proxyTemplateFile);
                string finalCodes = templateCodes.Replace("%SubassemblyClassName_Proxy%", "SciekTrojkatny50x50x20");
                finalCodes = finalCodes.Replace("%XamlFileName_Proxy%", "f58f521f6c054a9caaff4daaa3020e4c");
                finalCodes = finalCodes.Replace("%Version_Proxy%", "13.0.613.0");

                // default assemblies required by the proxy code
                string winformDLL = "System.Windows.Forms.dll";
                string CSharpDLL = "Microsoft.CSharp.dll";
                string systemDLL = "System.dll";
                string[] defaultAssembliesUsed = { winformDLL, CSharpDLL, systemDLL };

                // The stale library is removed first, so the compiler writes a new file in its
                // place.
                if (File.Exists(dllFile))
                    File.Delete(dllFile);

                CompileCodes(finalCodes, defaultAssembliesUsed, dllFile);
            }

            InitializeMethods(dllFile);
        }

        private static void InitializeMethods(string dllFile)
        {
            try
            {
                // Passing true to GetType makes a missing type throw, and that error is wrapped
                // below. GetMethod returns null for a missing method, so that only fails later,
                // when the wrapper invokes it.
                Assembly assembly = Assembly.LoadFrom(dllFile);
                Type type = assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.SciekTrojkatny50x50x20", true);
                _DrawMethod = type.GetMethod("Draw");
                _GetLogicalNamesMethod = type.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = type.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = type.GetMethod("GetOutputParameters");
                _subassemblyProxy = Activator.CreateInstance(type);
            }
            catch(Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy library!", ex);
            }
        }
    
        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument asks the compiler to include debug information, and the library
            // is written straight to the given path.
            CompilerParameters options = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            options.GenerateExecutable = false;
            using (CSharpCodeProvider provider = new CSharpCodeProvider())
            {
                CompilerResults results = provider.CompileAssemblyFromSource(options, sourceCodes);
                if (results.Errors.HasErrors)
                {
                    string errors = string.Empty;
                    // Each compiler error is added on its own line, so the exception message lists
                    // every one of them.
                    foreach (CompilerError error in results.Errors)
                        errors += Environment.NewLine + error.ToString();
                    throw new ApplicationException("Failed to compile assembly from source!" + errors);
                }
            }
        }
    
        public void Draw()
        {
            // Each wrapper passes no arguments and discards any return value of the proxy method.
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
