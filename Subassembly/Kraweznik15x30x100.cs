/*
 * Makes sure a compiled proxy library sits beside the executing assembly, then loads it and
 * forwards four calls to one shared proxy instance through reflection. The static constructor runs
 * once before the class is first used. It rebuilds the library from a text template when the
 * library is missing or older than the template, then caches four method handles and the instance
 * in static fields. Every Kraweznik15x30x100 object therefore shares that one proxy. A failure
 * thrown from the static constructor reaches callers wrapped in TypeInitializationException.
 */
using System;
using System.Reflection;
using System.CodeDom.Compiler;
using System.IO;

namespace Subassembly
{
    internal class Kraweznik15x30x100
    {
        /// <summary>
        /// Set only by InitializeMethods and read by the forwarders, so each forwarder relies on
        /// the static constructor having finished.
        /// </summary>
        private static object _subassemblyProxy = null;
        private static MethodInfo _DrawMethod = null;
        private static MethodInfo _GetLogicalNamesMethod = null;
        private static MethodInfo _GetInputParametersMethod = null;
        private static MethodInfo _GetOutputParametersMethod = null;

        static Kraweznik15x30x100()
        {
            string dirPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string dllFile = Path.Combine(dirPath, "9a590ec5b3224f07b88c725b3a20516e_Proxy.dll");

            // The template is looked up beside the host executable, which can be a different
            // directory from the one holding the proxy library.
            string exeDir = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            string templateFile = Path.Combine(exeDir, "ProxyDllTemplate.tpl");
            bool needUpdate = false;
            // If both the library and the template are missing, needUpdate is true and reading the
            // template throws.
            if (!File.Exists(dllFile))
                needUpdate = true;
            else if (File.Exists(templateFile))
            {
                DateTime dllWriteTime = File.GetLastWriteTime(dllFile);
                DateTime templateLastTime = File.GetLastWriteTime(templateFile);
                // A library written earlier than the template is rebuilt, while equal timestamps
                // keep the existing library.
                if (dllWriteTime < templateLastTime)
                    needUpdate = true;
            }
            else
            {
                // Without the template the proxy cannot be rebuilt, so the existing dll is loaded
                // as is.
                InitializeMethods(dllFile);
                return;
            }

            if (needUpdate)
            {
                string source = File.ReadAllText(templateFile);
                // Each placeholder is swapped for a fixed value, and a placeholder missing from
                // the template leaves the source unchanged.
                string newSource = source.Replace(@"%SubassemblyClassName_Proxy%", @"Kraweznik15x30x100");
                newSource = newSource.Replace(@"%XamlFileName_Proxy%", @"9a590ec5b3224f07b88c725b3a20516e");
                newSource = newSource.Replace(@"%Version_Proxy%", @"13.0.613.0");

                string winFormReference = @"System.Windows.Forms.dll";
                string csharpReference = @"Microsoft.CSharp.dll";
                string systemReference = @"System.dll";
                string[] referenceAssemblies = new string[] { winFormReference, csharpReference, systemReference };

                // Delete the existing dll
                if (File.Exists(dllFile))
                    File.Delete(dllFile);

                // Compilation writes the library to the same path that InitializeMethods loads
                // next.
                CompileCodes(newSource, referenceAssemblies, dllFile);
            }
            InitializeMethods(dllFile);
        }

        /// <summary>
        /// Any load or reflection failure is thrown on with its cause, rather than leaving the
        /// fields null for the forwarders to throw NullReferenceException.
        /// </summary>
        private static void InitializeMethods(string dllFile)
        {
            try
            {
                Assembly proxyAssm = Assembly.LoadFrom(dllFile);
                // Passing true makes GetType throw when the type is absent, and the catch below
                // wraps that exception.
                Type proxyType = proxyAssm.GetType(@"Autodesk.SubassemblyComposer.CivilRuntime.Kraweznik15x30x100", true);
                _DrawMethod = proxyType.GetMethod(@"Draw");
                _GetLogicalNamesMethod = proxyType.GetMethod(@"GetLogicalNames");
                _GetInputParametersMethod = proxyType.GetMethod(@"GetInputParameters");
                _GetOutputParametersMethod = proxyType.GetMethod(@"GetOutputParameters");
                // Activator.CreateInstance needs a public parameterless constructor on the proxy
                // type.
                _subassemblyProxy = Activator.CreateInstance(proxyType);
            }
            catch (System.Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy library!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The true argument asks for debug information alongside the dll written to
            // outputDLLPath.
            CompilerParameters compilerParams = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            compilerParams.GenerateExecutable = false;

            using (Microsoft.CSharp.CSharpCodeProvider csharpProvider = new Microsoft.CSharp.CSharpCodeProvider())
            {
                // Compiles in memory from the substituted source string, so no source file is
                // written to disk.
                CompilerResults compileResult = csharpProvider.CompileAssemblyFromSource(compilerParams, sourceCodes);
                if (compileResult.Errors.HasErrors)
                {
                    string errors = string.Empty;
                    // Every entry in the collection is appended on its own line, warnings
                    // included, once any error is present.
                    foreach (CompilerError error in compileResult.Errors)
                        errors += Environment.NewLine + error.ToString();
                    throw new ApplicationException("Failed to compile assembly from source!" + errors);
                }
            }
        }

        public void Draw()
        {
            // The null argument array fits a parameterless target, the return value is discarded,
            // and exceptions from the target surface wrapped in TargetInvocationException.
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
