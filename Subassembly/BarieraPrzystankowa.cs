/*
 * Builds or reuses a generated proxy assembly once per process and forwards calls to it through
 * reflection. The static constructor finds the proxy DLL beside this assembly and a template
 * beside the host executable. It rebuilds the DLL from the template when the DLL is missing or
 * older than the template. Rebuilding fills placeholders in the template text and compiles it with
 * CodeDom. It then loads the type, caching four method handles and one proxy instance in static
 * fields. Every instance shares that single proxy object.
 */
#pragma warning disable 1591

namespace Subassembly
{
    internal class BarieraPrzystankowa
    {
        /// <summary>
        /// Set only by InitializeMethods; all instances of this class call through this one object.
        /// </summary>
        private static object _subassemblyProxy;
        private static System.Reflection.MethodInfo _DrawMethod;
        private static System.Reflection.MethodInfo _GetLogicalNamesMethod;
        private static System.Reflection.MethodInfo _GetInputParametersMethod;
        private static System.Reflection.MethodInfo _GetOutputParametersMethod;

        static BarieraPrzystankowa()
        {
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;
            // The DLL folder comes from this assembly's location, while the template folder comes
            // from the running executable, so the two folders can differ.
            string _SubassemblyDataFolderName = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
            string _ProxyDllPath = System.IO.Path.Combine(_SubassemblyDataFolderName, "94741f2ec5034a01ba4a00971e18e058_Proxy.dll");
            string _TemplateProxyDllPath = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            _TemplateProxyDllPath = System.IO.Path.Combine(_TemplateProxyDllPath, "ProxyDllTemplate.tpl");
            bool _ProxyDllNeedReload = false;
            // Three outcomes: no DLL means rebuild, DLL plus template means rebuild only when the
            // template is newer, and DLL without template loads as is.
            if (! System.IO.File.Exists(_ProxyDllPath))
            {
                _ProxyDllNeedReload = true;
            }
            else if(System.IO.File.Exists(_TemplateProxyDllPath))
            {
                System.DateTime _DllTime = System.IO.File.GetLastWriteTime(_ProxyDllPath);
                System.DateTime _TemplateTime = System.IO.File.GetLastWriteTime(_TemplateProxyDllPath);

                // For example, a DLL written at 10:00 and a template at 11:00 trigger a rebuild,
                // while equal times do not.
                if (_DllTime < _TemplateTime)
                {
                    _ProxyDllNeedReload = true;
                }
            }
            else
            {
                // With a proxy DLL present but no template beside the executable, the existing DLL
                // is loaded as is.
                InitializeMethods(_ProxyDllPath);
                return;
            }

            if (_ProxyDllNeedReload)
            {
                // If the DLL was missing and no template exists either, this read throws, and the
                // static constructor fails, making the type unusable.
                string _sourcesCodes = System.IO.File.ReadAllText(_TemplateProxyDllPath);
                // This name must match the type name that InitializeMethods looks up after
                // loading.
                _sourcesCodes = _sourcesCodes.Replace("%SubassemblyClassName_Proxy%", "BarieraPrzystankowa");
                _sourcesCodes = _sourcesCodes.Replace("%XamlFileName_Proxy%", "94741f2ec5034a01ba4a00971e18e058");
                _sourcesCodes = _sourcesCodes.Replace("%Version_Proxy%", "13.5.131.0");

                string[] _Assemblies = new string[] {"System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll"};
                if (System.IO.File.Exists(_ProxyDllPath))
                {
                    // The old file is removed before compiling so the new DLL is written to the
                    // same path.
                    System.IO.File.Delete(_ProxyDllPath);
                }

                CompileCodes(_sourcesCodes, _Assemblies, _ProxyDllPath);
            }

            InitializeMethods(_ProxyDllPath);
        }

        private static void InitializeMethods(string dllFile)
        {
            // Any load or lookup failure is thrown on with its cause here, instead of later calls
            // failing on a null member.
            try
            {
                System.Reflection.Assembly dllInstance = System.Reflection.Assembly.LoadFrom(dllFile);
                // Passing true makes a missing type throw into the catch below.
                System.Type t = dllInstance.GetType("Autodesk.SubassemblyComposer.CivilRuntime.BarieraPrzystankowa", true);
                // Lookup is by name only, so a missing method yields null and an overloaded name
                // throws into the catch.
                _DrawMethod = t.GetMethod("Draw");
                _GetLogicalNamesMethod = t.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = t.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = t.GetMethod("GetOutputParameters");
                // This needs a public parameterless constructor on the generated type.
                _subassemblyProxy = System.Activator.CreateInstance(t);
            }
            catch(System.Exception ex)
            {
                throw new System.ApplicationException("Failed to load the proxy library!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument asks for debug information; the DLL is written to the given path
            // and later loaded from there.
            System.CodeDom.Compiler.CompilerParameters codeParameter = new System.CodeDom.Compiler.CompilerParameters(assembliesReferenced, outputDLLPath, true);
            
			codeParameter.GenerateExecutable = false;
            
            using (Microsoft.CSharp.CSharpCodeProvider provider = new Microsoft.CSharp.CSharpCodeProvider())
            {
                System.CodeDom.Compiler.CompilerResults results = provider.CompileAssemblyFromSource(codeParameter, sourceCodes);
                // Warnings alone do not stop the build; on errors every compiler message is
                // joined, each on its own line.
                if (results.Errors.HasErrors)
                {
                    string errors = string.Empty;
                    foreach (System.CodeDom.Compiler.CompilerError error in results.Errors)
                        errors += System.Environment.NewLine + error.ToString();
                    throw new System.ApplicationException("Failed to compile assembly from source!" + errors);
                }
            }
        }

        public void Draw()
        {
            // No arguments are passed and any return value is dropped; exceptions from the proxy
            // arrive wrapped in TargetInvocationException.
            _DrawMethod.Invoke(_subassemblyProxy, null);
        }

        public void GetLogicalNames()
        {
            // Like Draw, this only triggers the proxy method; nothing it returns reaches the
            // caller.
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

#pragma warning restore 1591
