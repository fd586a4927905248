/*
 * Wraps a proxy assembly that is built at run time and reached through reflection. On first use,
 * the static constructor decides whether to rebuild the proxy DLL beside this assembly from a
 * template in the executable's folder. If it rebuilds, the template is compiled with the CodeDOM
 * C# provider. The DLL is then loaded, and handles to four methods are cached together with one
 * shared proxy instance. The public instance methods only forward to that shared object, so every
 * instance of this class drives the same proxy. Exceptions thrown during this setup reach callers
 * as a TypeInitializationException.
 */
namespace Subassembly
{
    using System;
    using System.IO;
    using System.Windows.Forms;
    using System.Reflection;
    using System.CodeDom.Compiler;
    using Microsoft.CSharp;


    internal class Obrzeze8x30x100
    {
        private static object _subassemblyProxy;
        private static MethodInfo _DrawMethod;
        private static MethodInfo _GetLogicalNamesMethod;
        private static MethodInfo _GetInputParametersMethod;
        private static MethodInfo _GetOutputParametersMethod;

        static Obrzeze8x30x100()
        {
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;

            string assemblyDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string DllPath = Path.Combine(assemblyDirectory, "f6cb6bd04ad7448e81d8203971b9aa6e_Proxy.dll");
            string exeFolder = Path.GetDirectoryName(Application.ExecutablePath);
            string TemplateFile = Path.Combine(exeFolder, "ProxyDllTemplate.tpl");
            bool useTemplate = false;

            // The DLL is rebuilt when it is missing, or when it is older than the template. If
            // both files are missing, reading the template throws.
            if (!File.Exists(DllPath))
                useTemplate = true;
            else
            { 
                if (File.Exists(TemplateFile))
                {
                    DateTime dllWriteDate = File.GetLastWriteTime(DllPath);
                    DateTime templateWriteDate = File.GetLastWriteTime(TemplateFile);
                    // For example, a DLL last written before the template was edited is
                    // recompiled.
                    if (dllWriteDate < templateWriteDate)
                        useTemplate = true;
                }
                else
                {
                    // With no template there is nothing to rebuild from, so the existing DLL is
                    // loaded as it is.
                    InitializeMethods(DllPath);
                    return;
                }
            }

            if (useTemplate)
            {
                string templateString = File.ReadAllText(TemplateFile);
                // Each placeholder must match the template text exactly; a token that does not
                // match stays in the source and may break compilation.
                string source = templateString.Replace("%SubassemblyClassName_Proxy%", "Obrzeze8x30x100");
                source = source.Replace("%XamlFileName_Proxy%", "f6cb6bd04ad7448e81d8203971b9aa6e");
                source = source.Replace("%Version_Proxy%", "13.0.613.0");

                string[] assemblies = { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };

                // The old DLL is removed so the compiler can write its output to the same path.
                if (File.Exists(DllPath))
                    File.Delete(DllPath);
                CompileCodes(source, assemblies, DllPath);
            }

            InitializeMethods(DllPath); 
        }

        private static void InitializeMethods(string dllFile)
        {
            try
            {
                Assembly lib = Assembly.LoadFrom(dllFile);
                // Passing true makes a missing type throw, and that exception is wrapped below.
                // GetMethod returns null for a missing name, which only fails later, at Invoke.
                Type proxyType = lib.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Obrzeze8x30x100",true);
                _DrawMethod = proxyType.GetMethod("Draw");
                _GetLogicalNamesMethod = proxyType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = proxyType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = proxyType.GetMethod("GetOutputParameters"); 
                // A single instance is shared by all wrapper objects through these static fields.
                _subassemblyProxy = Activator.CreateInstance(proxyType);
            }
            catch (Exception ex) 
            { 
                throw new ApplicationException("Failed to load the proxy library!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument turns on debug information, and the output goes to the given
            // path.
            CompilerParameters cp = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            cp.GenerateExecutable = false;

            using (CSharpCodeProvider cscp = new CSharpCodeProvider())
            { 
                CompilerResults cr = cscp.CompileAssemblyFromSource(cp, sourceCodes);
                // The message of each compiler error is appended on its own line, so one exception
                // reports them all.
                if (cr.Errors.HasErrors)
                { 
                    string errors = string.Empty;
                    foreach (CompilerError error in cr.Errors)
                        errors += Environment.NewLine + error.ToString();
                    throw new ApplicationException("Failed to compile assembly from source!" + errors); 
                }
            }
        }

        /// <summary>
        /// The call passes no arguments and discards any return value; an exception inside the
        /// proxy arrives wrapped in a TargetInvocationException.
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
            _GetOutputParametersMethod.Invoke(_subassemblyProxy,null);
        }

        public void GetInputParameters()
        {
            _GetInputParametersMethod.Invoke(_subassemblyProxy,null);
        }
    }
}
