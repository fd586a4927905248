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

            // The library sits beside this assembly, while the template is looked up beside the
            // host executable, so the two folders can differ.
            string xmlFullPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string DllPath = Path.Combine(xmlFullPath, "f6cb6bd04ad7448e81d8203971b9aa6e_Proxy.dll");
            string currentFolder = Path.GetDirectoryName(Application.ExecutablePath);
            string TempFile = Path.Combine(currentFolder, "ProxyDllTemplate.tpl");
            bool useTemplate = false;

            if (!File.Exists(DllPath))
                useTemplate = true;
            else
            { 
                if (File.Exists(TempFile))
                {
                    DateTime writeDate = File.GetLastWriteTime(DllPath);
                    DateTime writeDate2 = File.GetLastWriteTime(TempFile);
                    // Rebuilds only when the template is strictly newer than the library; equal
                    // timestamps keep the existing library.
                    if (writeDate < writeDate2)
                        useTemplate = true;
                }
                else
                {
                    InitializeMethods(DllPath);
                    return;
                }
            }

            if (useTemplate)
            {
                string tempString = File.ReadAllText(TempFile);
                // The placeholders are replaced in the template text before compiling, so the
                // generated class name matches the type looked up below.
                string s = tempString.Replace("%SubassemblyClassName_Proxy%", "Obrzeze8x30x100");
                s = s.Replace("%XamlFileName_Proxy%", "f6cb6bd04ad7448e81d8203971b9aa6e");
                s = s.Replace("%Version_Proxy%", "13.0.613.0");

                string s1 = "System.Windows.Forms.dll";
                string s2 = "Microsoft.CSharp.dll";
                string s3 = "System.dll";

                string[] assemblies = { s1, s2, s3 };

                // The old library is removed before compiling so the compiler writes a fresh file
                // at the same path.
                if (File.Exists(DllPath))
                    File.Delete(DllPath);
                CompileCodes(s, assemblies, DllPath);
            }

            InitializeMethods(DllPath); 
        }

        private static void InitializeMethods(string dllFile)
        {
            try
            {
                // LoadFrom keeps the file locked for the life of the process, so it cannot be
                // deleted or rebuilt until the host restarts.
                Assembly lib = Assembly.LoadFrom(dllFile);
                // Passing true makes a missing type throw, which is caught below, rather than
                // return null.
                Type TClass = lib.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Obrzeze8x30x100",true);
                _DrawMethod = TClass.GetMethod("Draw");
                _GetLogicalNamesMethod = TClass.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = TClass.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = TClass.GetMethod("GetOutputParameters"); 
                _subassemblyProxy = Activator.CreateInstance(TClass);
            }
            catch (Exception ex) 
            { 
                throw new ApplicationException("Failed to load the proxy library!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument asks for debug information; the output goes straight to the given
            // path rather than memory.
            CompilerParameters cp = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            cp.GenerateExecutable = false;

            using (CSharpCodeProvider cscp = new CSharpCodeProvider())
            { 
                CompilerResults cr = cscp.CompileAssemblyFromSource(cp, sourceCodes);
                if (cr.Errors.HasErrors)
                { 
                    // Thrown inside the static constructor, this reaches callers as a
                    // TypeInitializationException on first use of the class.
                    string errors = string.Empty;
                    foreach (CompilerError error in cr.Errors)
                        errors += Environment.NewLine + error.ToString();
                    throw new ApplicationException("Failed to compile assembly from source!" + errors); 
                }
            }
        }

        /// <summary>
        /// All instances share the one static proxy object; each call passes no arguments.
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
