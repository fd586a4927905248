using System;
using System.Reflection;
using System.IO;
using System.CodeDom.Compiler;
using Microsoft.CSharp;


namespace Subassembly
{
   
    internal class LiniaJednotorowa_Peron_Jednokrawędziowy
    {
        private static object _subassemblyProxy;
        private static MethodInfo _DrawMethod;
        private static MethodInfo _GetLogicalNamesMethod;
        private static MethodInfo _GetInputParametersMethod;
        private static MethodInfo _GetOutputParametersMethod;

        static LiniaJednotorowa_Peron_Jednokrawędziowy()
        {
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;

            string localPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string outputDLLPath = Path.Combine(localPath, "e604924863e6409baf4ac7b86a7682de" + "_Proxy.dll");
            // The template is looked up beside the host executable, while the proxy DLL is written
            // beside this assembly; these may be different folders.
            string tplPath = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath); 
            string templateProxyPath = Path.Combine(tplPath, "ProxyDllTemplate.tpl");
            //if we need to compile new code
            bool needCompile = false;
            //if the proxy dll already exists
            if (!File.Exists(outputDLLPath))
                needCompile = true;
            else if (File.Exists(templateProxyPath))
            {
                //determine whether the template is newer than the proxy
                DateTime dllTime = File.GetLastWriteTime(outputDLLPath);
                DateTime templateTime = File.GetLastWriteTime(templateProxyPath);
                 
                // Rebuild only when the template is strictly newer than the proxy; equal write
                // times keep the existing DLL.
                if (templateTime > dllTime)
                    needCompile = true;
            }
            //however, if we cannot find the template, simply use the existing proxy
            else
            {
                 // With no template there is nothing to build from, so an existing proxy is loaded
                 // as is, even if it is out of date.
                 InitializeMethods(outputDLLPath);
                 return;
            }

            //start to compile the new code if needed
            if (needCompile)
            {
                string sourceCodes = File.ReadAllText(templateProxyPath);
                // The placeholders must be filled with the same class name that InitializeMethods
                // later looks up, or the type lookup fails.
                sourceCodes = sourceCodes.Replace("%SubassemblyClassName_Proxy%", "LiniaJednotorowa_Peron_Jednokrawędziowy");
                sourceCodes = sourceCodes.Replace("%XamlFileName_Proxy%", "e604924863e6409baf4ac7b86a7682de");
                sourceCodes = sourceCodes.Replace("%Version_Proxy%", "13.3.854.0"); 

                string winforms = "System.Windows.Forms.dll";
                string csharp = "Microsoft.CSharp.dll";
                string sysDll = "System.dll";
                string[] assembliesReferenced = {winforms, csharp, sysDll};
                
                //Delete the old dll first
                if (File.Exists(outputDLLPath))
                    File.Delete(outputDLLPath);

                // A compile error throws out of the static constructor, so the type fails to
                // initialize; the old DLL has already been deleted by then.
                CompileCodes(sourceCodes, assembliesReferenced, outputDLLPath);                
            }

            //The sourceCodes are now in the proxy dll, we can initalize the methods now
            InitializeMethods(outputDLLPath);                
        }

        private static void InitializeMethods(string dllFile)
        {
            try
            {
                Assembly theAssembly = Assembly.LoadFrom(dllFile);
                // Passing true makes a missing type throw into the catch below.
                Type theType = theAssembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime." + "LiniaJednotorowa_Peron_Jednokrawędziowy", true);
                _DrawMethod = theType.GetMethod("Draw");
                _GetLogicalNamesMethod = theType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = theType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = theType.GetMethod("GetOutputParameters");
                // One proxy instance is held in a static field and shared by every instance of
                // this class.
                _subassemblyProxy = Activator.CreateInstance(theType);
            }
            catch(Exception ex)
            {                 
                throw new ApplicationException("Failed to load the proxy library!", ex);
            }
        }

        //Compile the C# code into a DLL
        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument asks for debug information; the output goes to outputDLLPath
            // instead of staying in memory.
            CompilerParameters cp = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            cp.GenerateExecutable = false; 
			CSharpCodeProvider provider = new CSharpCodeProvider();
            try
            {
                CompilerResults cr = provider.CompileAssemblyFromSource(cp, sourceCodes);
                if (cr.Errors.HasErrors)
                {
                    string errors = string.Empty;
                    foreach (CompilerError error in cr.Errors)
                        errors += Environment.NewLine + error.ToString();
                    throw new System.ApplicationException("Failed to compile assembly from source!" + errors);
                }
            }
            finally
            {
                provider.Dispose();
            }
        }
        
        /// <summary>
        /// All four wrappers call the proxy with no arguments, and any return value is discarded.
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
