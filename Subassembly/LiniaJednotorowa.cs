/*
 * Ensures a proxy library exists next to the executing assembly, then loads it and keeps one
 * instance of a type from it for every caller to share. When the library is missing, or older than
 * a text template beside the application executable, the static constructor fills the template's
 * placeholders with fixed strings and compiles it. The four public instance methods each invoke
 * one cached method on that single shared object with no arguments and ignore any return value, so
 * every LiniaJednotorowa object drives the same proxy.
 */
namespace Subassembly
{
    using System;
    using System.CodeDom.Compiler;
    using System.Reflection;
    using System.Windows.Forms;

    using Microsoft.CSharp;

    internal class LiniaJednotorowa
    {
        /// <summary>
        /// Static, so it is created once by InitializeMethods and shared by all instances; the
        /// method handles below are invoked on it.
        /// </summary>
        private static object _subassemblyProxy = null;
        private static MethodInfo _DrawMethod = null;
        private static MethodInfo _GetLogicalNamesMethod = null;
        private static MethodInfo _GetInputParametersMethod = null;
        private static MethodInfo _GetOutputParametersMethod = null;

        static LiniaJednotorowa()
        {
            string currentDataDir = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string proxyDllFile = System.IO.Path.Combine(currentDataDir, "8b694f15662545a295664793374d8c47_Proxy.dll");
            string proxyDllTemplateFile = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), "ProxyDllTemplate.tpl");

            // The library is rebuilt when it is absent, or when the template's last write time is
            // newer, e.g. a library written at 10:00 and a template changed at 10:05.
            bool needToCompileCodeForProxy = false;
            if (!System.IO.File.Exists(proxyDllFile))
                needToCompileCodeForProxy = true;
            else
            {
                if (System.IO.File.Exists(proxyDllTemplateFile))
                {
                    System.DateTime timeProxyDll = System.IO.File.GetLastWriteTime(proxyDllFile);
                    System.DateTime timeTemplate = System.IO.File.GetLastWriteTime(proxyDllTemplateFile);
                    if (timeProxyDll < timeTemplate)
                        needToCompileCodeForProxy = true;
                }
                else
                {
                    // The library exists but no template is present to rebuild from, so the
                    // library is loaded as is.
                    InitializeMethods(proxyDllFile);
                    return;
                }
            }

            if (needToCompileCodeForProxy)
            {
                string codes = System.IO.File.ReadAllText(proxyDllTemplateFile);
                codes = codes.Replace("%SubassemblyClassName_Proxy%", "LiniaJednotorowa");
                codes = codes.Replace("%XamlFileName_Proxy%", "8b694f15662545a295664793374d8c47");
                codes = codes.Replace("%Version_Proxy%", "13.3.854.0");

                string[] references = new string[]{"System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll"};

                // Deleting before compiling means a failed compile leaves no library behind, so
                // the next load sees it missing and tries to compile again.
                if (System.IO.File.Exists(proxyDllFile))
                    System.IO.File.Delete(proxyDllFile);

                CompileCodes(codes, references, proxyDllFile);
            }

            InitializeMethods(proxyDllFile);
        }

        private static void InitializeMethods(string dllFile)
        {
            try
            {
                // Any failure here is thrown on with its cause, so a broken or wrong library
                // surfaces here rather than later as a NullReferenceException from the public
                // methods.
                Assembly assembly = Assembly.LoadFrom(dllFile);
                // Passing true makes GetType throw when the type is absent, and the catch below
                // wraps that with the load message.
                Type type = assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.LiniaJednotorowa", true);
                _DrawMethod = type.GetMethod("Draw");
                _GetLogicalNamesMethod = type.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = type.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = type.GetMethod("GetOutputParameters");

                _subassemblyProxy = Activator.CreateInstance(type);
            }
            catch (System.Exception ex)
            {
                throw new System.ApplicationException("Failed to load the proxy library!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The arguments are the references, the output path and true for debug information;
            // GenerateExecutable false makes the output a library rather than an executable.
            CompilerParameters compileParams = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            compileParams.GenerateExecutable = false;

            using (CSharpCodeProvider csharpProvider = new CSharpCodeProvider())
            {
                CompilerResults compileResults = csharpProvider.CompileAssemblyFromSource(compileParams, sourceCodes);
                if (compileResults.Errors.HasErrors)
                {
                    string errors = string.Empty;
                    // Each compiler error goes on its own line of the exception message so all of
                    // them are reported, not only the first.
                    foreach (CompilerError error in compileResults.Errors)
                        errors += Environment.NewLine + error.ToString();
                    throw new System.ApplicationException("Failed to compile assembly from source!" + errors);
                }
            }
        }

        /// <summary>
        /// Invoke is given null because the target takes no parameters; an exception thrown inside
        /// the proxy reaches the caller wrapped in a TargetInvocationException.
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
    }
}
