namespace Subassembly {
    using System;
    using System.CodeDom.Compiler;
    using System.Reflection;
    
    
    internal class barieraSP10n {
        #region Constructor
#region CustomCodeRegion1
#endregion
        #region ctorCode
        static barieraSP10n() {
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;
            System.String assemblyDirectory = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
            System.String proxyDllPath = System.IO.Path.Combine(assemblyDirectory, "0548983e25bb4f6bba3b72c75d31be58_Proxy.dll");
            System.String exeFilePath = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            System.String tplPath = System.IO.Path.Combine(exeFilePath, "ProxyDllTemplate.tpl");
            Boolean recompile = false;

            if (!System.IO.File.Exists(proxyDllPath)) {
                recompile = true;
            } else {
                if (System.IO.File.Exists(tplPath)) {
                    System.DateTime dllTime = System.IO.File.GetLastWriteTime(proxyDllPath);
                    System.DateTime tplTime = System.IO.File.GetLastWriteTime(tplPath);
                    
                    if (dllTime < tplTime) {
                        recompile = true;
                    }
                }
                else {
                    InitializeMethods(proxyDllPath);
                    return;
                }
            }

            if (recompile) {
                System.String classTemplateText = System.IO.File.ReadAllText(tplPath);
                System.String classText = classTemplateText.Replace("%SubassemblyClassName_Proxy%", "barieraSP10n");
                classText = classText.Replace("%XamlFileName_Proxy%", "0548983e25bb4f6bba3b72c75d31be58");
                classText = classText.Replace("%Version_Proxy%", "13.2.707.0");
                String windowsFormsDllName = "System.Windows.Forms.dll";
                String dynamicDllName = "Microsoft.CSharp.dll";
                String sysDllName = "System.dll";
                String[] referenceDlls = { windowsFormsDllName, dynamicDllName, sysDllName };
                
                if (System.IO.File.Exists(proxyDllPath)) {
                    System.IO.File.Delete(proxyDllPath);
                }
                
                CompileCodes(classText, referenceDlls, proxyDllPath);
            }
            
            InitializeMethods(proxyDllPath);
        }
        private static void InitializeMethods(String dllFile) {
            try {
                System.Reflection.Assembly assembly = System.Reflection.Assembly.LoadFrom(dllFile);
                System.Type type = assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.barieraSP10n", true);
                _DrawMethod = type.GetMethod("Draw");
                _GetLogicalNamesMethod = type.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = type.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = type.GetMethod("GetOutputParameters");
                _subassemblyProxy = System.Activator.CreateInstance(type);
            } catch (System.Exception ex) {
                throw new System.ApplicationException("Failed to load the proxy library!", ex);
            }
        }
        private static void CompileCodes(String sourceCodes, String[] assembliesReferenced, String outputDLLPath) {
            System.CodeDom.Compiler.CompilerParameters cp = new System.CodeDom.Compiler.CompilerParameters(assembliesReferenced, outputDLLPath, true);
            cp.GenerateExecutable = false;
            using (Microsoft.CSharp.CSharpCodeProvider provider = new Microsoft.CSharp.CSharpCodeProvider()) {
                System.CodeDom.Compiler.CompilerResults cr = provider.CompileAssemblyFromSource(cp, sourceCodes);
                if (cr.Errors.HasErrors) {
                    string errors = string.Empty;
                    foreach (CompilerError error in cr.Errors)
                        errors += Environment.NewLine + error.ToString();
                    throw new System.ApplicationException("Failed to compile assembly from source!" + errors);
                }
            }
        }
#endregion
#endregion
        #region fields
#region CustomCodeRegion2
#endregion
        private static System.Object _subassemblyProxy;
        private static MethodInfo _DrawMethod;
        private static MethodInfo _GetLogicalNamesMethod;
        private static MethodInfo _GetInputParametersMethod;
        private static MethodInfo _GetOutputParametersMethod;
#endregion
        #region Methods
#region CustomCodeRegion3
#endregion
        public void Draw() {
            _DrawMethod.Invoke(_subassemblyProxy, null);
        }
        public void GetLogicalNames() {
            _GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
        }
        public void GetOutputParameters() {
            _GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
        }
        public void GetInputParameters() {
            _GetInputParametersMethod.Invoke(_subassemblyProxy, null);
        }
#endregion
    }
}
