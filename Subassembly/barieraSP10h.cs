using System;
using System.Reflection;
using System.CodeDom.Compiler;
using System.Windows.Forms;
using System.IO;
using Microsoft.CSharp;

namespace Subassembly
{
	class barieraSP10h
	{
        // Inner loader, NO MATTER HOW MANY SAME SUBASSEMBLIES, ONLY ONE LOADER!
		#region Inner loader class
        private static object _subassemblyProxy = null;
        private static MethodInfo _DrawMethod = null;
        private static MethodInfo _GetLogicalNamesMethod = null;
        private static MethodInfo _GetInputParametersMethod = null;
        private static MethodInfo _GetOutputParametersMethod = null;

        // Compile proxy code to verify if there are any changes of the subassembly part codes when loading this subassembly, especially in case moved across machine environments
        // Determine code compile or not by seeing if there exists the dll and if the compiled lastModifiedTime < template srouce lastModifiedTime
        static barieraSP10h()
        {

            string path = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            // The library is looked for beside this assembly, but the template beside the host
            // executable, so the two can sit in different folders.
            string dllFile = Path.Combine(path, "67ba72073b824751a5ca5c1d33d61b74_Proxy.dll");
            path = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            string templateFile = Path.Combine(path, "ProxyDllTemplate.tpl");
            
            
            //Start hard comparition compile
            bool compileSourceCodes = false;
            if (!File.Exists(dllFile))
                compileSourceCodes = true;
            else
            {
                // With a library present but no template, the existing library is loaded as is.
                if (File.Exists(templateFile))
                {
                    DateTime dateTimeProxyDllLastModified = File.GetLastWriteTime(dllFile);
                    DateTime dateTimeSubassemblyComposerCodesDllTplLastModified = File.GetLastWriteTime(templateFile);
                    // Rebuild only when the library is strictly older than the template; equal
                    // timestamps keep the existing library.
                    if (dateTimeProxyDllLastModified < dateTimeSubassemblyComposerCodesDllTplLastModified)
                        compileSourceCodes = true;
                }
                else
                {
                    InitializeMethods(dllFile);
                    return;      // template file not found!
                }
            }

            if (compileSourceCodes)
            {
                // Reached with no library and no template too, in which case ReadAllText throws
                // from the static constructor and the type cannot be used afterwards.
                string content = System.IO.File.ReadAllText(templateFile);
                // The placeholder names must match the template text exactly; an unmatched
                // placeholder is left in the source and the compile is likely to fail.
                string contentTemp = content.Replace(@"%SubassemblyClassName_Proxy%", @"barieraSP10h");
                contentTemp = contentTemp.Replace(@"%XamlFileName_Proxy%", @"67ba72073b824751a5ca5c1d33d61b74");
                contentTemp = contentTemp.Replace(@"%Version_Proxy%", @"13.2.707.0");
                string[] assembliesReferenced = new string[] { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };

                // The old library is deleted before compiling, so a failed compile leaves no
                // library at all and the next start compiles again.
                if (File.Exists(dllFile))
                    File.Delete(dllFile);

                CompileCodes(contentTemp, assembliesReferenced, dllFile);
            }

            InitializeMethods(dllFile);
        }

        private static void InitializeMethods(string dllFile)
        {
            try
            {
                Assembly asm = Assembly.LoadFrom(dllFile);
                // The throwOnError flag makes a missing type throw into the catch below.
                Type tp = asm.GetType("Autodesk.SubassemblyComposer.CivilRuntime.barieraSP10h", true);
                _DrawMethod = tp.GetMethod("Draw");
                _GetLogicalNamesMethod = tp.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = tp.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = tp.GetMethod("GetOutputParameters");
                _subassemblyProxy = Activator.CreateInstance(tp);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy library!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The true argument asks for debug information alongside the library.
            CompilerParameters paras = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            paras.GenerateExecutable = false;
            using (CSharpCodeProvider codeProvider = new CSharpCodeProvider())
            {
                CompilerResults results = codeProvider.CompileAssemblyFromSource(paras, sourceCodes);
                if (results.Errors.HasErrors)
                {
                    // Thrown from the static constructor, this surfaces as a
                    // TypeInitializationException on first use of the class.
                    string errors = string.Empty;
                    foreach (CompilerError error in results.Errors)
                        errors += Environment.NewLine + error.ToString();
                    throw new ApplicationException("Failed to compile assembly from source!" + errors);
                }
            }
        }
        
		#endregion


		#region Define and rewrite the 4 methods: Draw(), GetLogicalNames(), GetInputParameters(), GetOutputParameters()
		/*Forward to the proxy assembly methods, step 1/4*/
		public void Draw()
		{
            // All instances share one static proxy; a null method field here means loading failed
            // earlier.
            _DrawMethod.Invoke(_subassemblyProxy, null);
		}
		/*Forward to the proxy assembly methods, step 2/4*/
		public void GetLogicalNames()
		{
            _GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
		}
		/*Forward to the proxy assembly methods, step 3/4*/
		public void GetOutputParameters()
		{
            _GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
		}
        /*Forward to the proxy assembly methods, step 4/4*/
        public void GetInputParameters()
		{
            _GetInputParametersMethod.Invoke(_subassemblyProxy, null);     
		}
		#endregion
	}
}
