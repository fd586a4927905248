/*
 * Forwards four parameterless calls to an instance of a proxy type loaded by reflection from a DLL
 * beside this assembly. The static constructor runs once and decides whether to regenerate that
 * DLL from a template: it does so when the DLL is missing, or when the template is newer than it.
 * To regenerate, it fills the template's placeholders, compiles the result with the CodeDOM C#
 * provider and then loads it. The instance and method handles live in static fields shared by
 * every instance. If the static constructor throws, the language makes every later use of the type
 * throw TypeInitializationException.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Reflection;
using System.CodeDom.Compiler;
using Microsoft.CSharp;

namespace Subassembly
{
    
    
    internal class barieraSP05n
    {
        
        private static object _subassemblyProxy = null;
        
        private static MethodInfo _DrawMethod = null;
        
        private static MethodInfo _GetLogicalNamesMethod = null;
        
        private static MethodInfo _GetInputParametersMethod = null;
        
        private static MethodInfo _GetOutputParametersMethod = null;
        
        static barieraSP05n()
        {
            // create a local copy of the sub source code and compile it into an assembly
            string assemblyLocation                 = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string proxyClassDllPath            = Path.Combine(assemblyLocation, "13abe5aad09e4dc39a1bbc63dcce82f1_Proxy.dll");
            string proxyDllSourceCodeTemplatePath   = Path.GetDirectoryName(Application.ExecutablePath);
            proxyDllSourceCodeTemplatePath          = Path.Combine(proxyDllSourceCodeTemplatePath, "ProxyDllTemplate.tpl");
            
            bool needToCreateOrUpdateAssemblyDLL = false;
            if (!File.Exists(proxyClassDllPath))
            {
                needToCreateOrUpdateAssemblyDLL = true;
            }
            else if (File.Exists(proxyDllSourceCodeTemplatePath)) // does not exist if packed up in a bundle
            {
                DateTime proxyClassDllFileTime              = File.GetLastWriteTime(proxyClassDllPath);
                DateTime proxyDllSourceCodeTemplateFileTime = File.GetLastWriteTime(proxyDllSourceCodeTemplatePath);
                // The comparison is strict, so a template with the same timestamp as the DLL keeps
                // the existing DLL.
                if (proxyClassDllFileTime < proxyDllSourceCodeTemplateFileTime)
                {
                    needToCreateOrUpdateAssemblyDLL = true;
                }
            }
            else
            {
                // if this sub is loaded from a bundle
                InitializeMethods(proxyClassDllPath);
                // Returning here skips the compile step, so an existing DLL is used as is when no
                // template is present to compare against.
                return;
            }
            
            if (needToCreateOrUpdateAssemblyDLL)
            {
                string codes = File.ReadAllText(proxyDllSourceCodeTemplatePath);
                // String.Replace swaps every occurrence and leaves the text unchanged when a
                // placeholder is absent.
                string genCodes = codes.Replace("%SubassemblyClassName_Proxy%", "barieraSP05n");
                genCodes = genCodes.Replace("%XamlFileName_Proxy%", "13abe5aad09e4dc39a1bbc63dcce82f1");
                genCodes = genCodes.Replace("%Version_Proxy%", "13.2.707.0");
                string[] referenceAssemblies = new string[]{
                                                        "System.Windows.Forms.dll", 
                                                        "Microsoft.CSharp.dll",
                                                        "System.dll"};
                // A stale DLL is removed before compiling, so the compiler writes to that path
                // afresh.
                if (File.Exists(proxyClassDllPath))
                {
                    File.Delete(proxyClassDllPath);
                }
                
                CompileCodes(genCodes, referenceAssemblies, proxyClassDllPath);
            }
            InitializeMethods(proxyClassDllPath);
        }
        
        private static void InitializeMethods(string dllFile)
        {
            // Any load, lookup or construction failure is thrown on with its cause here, not later
            // as a null call in the forwarding methods.
            try
            {
                Assembly assembly = Assembly.LoadFrom(dllFile);
                // Passing true makes a missing type throw TypeLoadException here. GetMethod
                // returns null rather than throwing when a name is absent.
                Type type = assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.barieraSP05n", true);
                _DrawMethod = type.GetMethod("Draw");
                _GetLogicalNamesMethod = type.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = type.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = type.GetMethod("GetOutputParameters");
                
                // Activator.CreateInstance needs a public parameterless constructor on the proxy
                // type.
                _subassemblyProxy = Activator.CreateInstance(type);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy library!", ex);
        	}
        }
        
        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument turns on debug information for the generated DLL.
            CompilerParameters cp = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            cp.GenerateExecutable = false;
            
            using(CSharpCodeProvider csc = new CSharpCodeProvider())
            {
                CompilerResults crs = csc.CompileAssemblyFromSource(cp, sourceCodes);
                // Only errors abort; warnings are ignored and the DLL is kept.
                if (crs.Errors.HasErrors)
                {
                    string errors = string.Empty;
                    foreach (CompilerError error in crs.Errors)
                        errors += Environment.NewLine + error.ToString();
                    throw new ApplicationException("Failed to compile assembly from source!" + errors);
                }
            }
        }
        
        public void Draw()
        {
            // A null argument array requires a parameterless target. The return value is
            // discarded, and an exception inside the proxy arrives wrapped in
            // TargetInvocationException.
            _DrawMethod.Invoke(_subassemblyProxy, null);
        }
        
        public void GetLogicalNames()
        {
            // Same forwarding as Draw; any result the proxy method returns is lost.
            _GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
        }
        
        public void GetOutputParameters()
        {
            _GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
        }
        
        public void GetInputParameters()
        {
            _GetInputParametersMethod.Invoke(_subassemblyProxy , null);
        }
    }
}
