/*
 * Wraps one object in a separately compiled proxy assembly and forwards instance calls to it by
 * reflection. The static constructor decides whether that assembly must be regenerated from a text
 * template, compiles it when needed, then loads it. It caches the proxy instance and four method
 * handles in static fields. Every wrapper instance therefore shares the same proxy object, and
 * each public method relies on the static constructor having finished without throwing.
 */
#pragma warning disable 1591

namespace Subassembly
{
    using System;
    using System.IO;
    using System.Windows.Forms;
    using System.Reflection;
    using System.CodeDom.Compiler;
    using Microsoft.CSharp;

    /// <summary>
    /// <para>Represents a Subassembly in the assembly 64402dfc09414059858d81e1dcd52a88.</para>
    /// <para>Version 13.0.613.0.</para>
    /// </summary>
    internal class Kraweznik15x25x100
    {
        #region Methods

        /// <summary>
        /// Set once in InitializeMethods and shared by all instances; it stays null if loading
        /// fails.
        /// </summary>
        static object _subassemblyProxy = null;

        /// <summary>
        /// Found by name in InitializeMethods; GetMethod returns null when no public method has
        /// that name.
        /// </summary>
        static MethodInfo _DrawMethod = null;

        static MethodInfo _GetLogicalNamesMethod = null;

        static MethodInfo _GetInputParametersMethod = null;

        static MethodInfo _GetOutputParametersMethod = null;

        /// <summary>
        /// Runs once per AppDomain. If the dll exists but the template does not, the existing dll is
        /// loaded as is.
        /// </summary>
        static Kraweznik15x25x100()
        {
            // Locate the proxy dll, and also its template file.
            //
            string executingPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            // The dll is looked for beside this assembly, while the template is looked for beside
            // the host executable, so the two folders can differ.
            string dllFile = Path.Combine(executingPath, "64402dfc09414059858d81e1dcd52a88_Proxy.dll");

            string appPath = Path.GetDirectoryName(Application.ExecutablePath);
            string templateFile = Path.Combine(appPath, "ProxyDllTemplate.tpl");

            // Check whether rebuilding of dll is needed.
            // 
            bool needRebuilding = false;

            // compare modified time
            if (!File.Exists(dllFile))
            {
                // A missing dll forces a compile from the template.
                needRebuilding = true;
            }
            else if (File.Exists(templateFile))
            {
                DateTime dllFileLastWrittenTime = File.GetLastWriteTime(dllFile);

                DateTime templateFileLastWrittenTime = File.GetLastWriteTime(templateFile);

                // A rebuild happens only when the template is strictly newer, for example a dll
                // written before the template was last saved; equal times keep the existing dll.
                if (dllFileLastWrittenTime < templateFileLastWrittenTime)
                    needRebuilding = true;
            }
            else
            {
                // No template file found in the folder, but other Subassembly setup files found.
                InitializeMethods(dllFile);
                // Returning here skips compilation and loads whatever dll is present.
                return;
            }

            // To rebuild the proxy dll.
            //
            if (needRebuilding)
            {
                string proxySourceCodes = File.ReadAllText(templateFile);
                // Each Replace swaps every occurrence of its token; a token absent from the
                // template leaves the text unchanged.
                proxySourceCodes = proxySourceCodes.Replace("%SubassemblyClassName_Proxy%", "Kraweznik15x25x100");
                proxySourceCodes = proxySourceCodes.Replace("%XamlFileName_Proxy%", "64402dfc09414059858d81e1dcd52a88");
                proxySourceCodes = proxySourceCodes.Replace("%Version_Proxy%", "13.0.613.0");

                string windowsFormsDll = "System.Windows.Forms.dll";
                string cSharpDll = "Microsoft.CSharp.dll";
                string systemDll = "System.dll";
                string[] dllReferences = new string[] { windowsFormsDll, cSharpDll, systemDll };

                // If compilation then fails, no dll remains, so the next run takes the rebuild
                // path again.
                if (File.Exists(dllFile))
                    File.Delete(dllFile);

                // build it by source code
                CompileCodes(proxySourceCodes, dllReferences, dllFile);
            }

            // Initialize
            //
            InitializeMethods(dllFile);
        }

        static void InitializeMethods(string dllFile)
        {
            try
            {
                // Loading happens inside the static constructor, so it runs at most once per
                // AppDomain.
                Assembly proxyAssembly = Assembly.LoadFrom(dllFile);

                // Passing true makes a missing type throw into the catch below.
                Type subType = proxyAssembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Kraweznik15x25x100", true);

                _DrawMethod = subType.GetMethod("Draw");

                _GetLogicalNamesMethod = subType.GetMethod("GetLogicalNames");

                _GetInputParametersMethod = subType.GetMethod("GetInputParameters");

                _GetOutputParametersMethod = subType.GetMethod("GetOutputParameters");

                // The proxy type needs a public parameterless constructor. The instance is created
                // last, so it is non-null only after all four lookups have run.
                _subassemblyProxy = Activator.CreateInstance(subType);
            }
            catch (Exception ex)
            {
                // The original exception is kept as the inner exception. Thrown from the static
                // constructor, it reaches callers as TypeInitializationException, and the class
                // stays unusable in this AppDomain.
                throw new ApplicationException("Failed to load the proxy library!", ex);
            }
        }

        static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // Passing true requests debug information for the generated library.
            CompilerParameters parameters = new CompilerParameters(
                                    assembliesReferenced, // assembly references
                                    outputDLLPath, // specified the DLL file name
                                    true // include debug information or not
                                   );
            // Produces a class library rather than an executable.
            parameters.GenerateExecutable = false;

            using (CSharpCodeProvider provider = new CSharpCodeProvider())
            {
                // Invoke compilation.
                CompilerResults cr = provider.CompileAssemblyFromSource(parameters, sourceCodes);

                // Error handling
                if (cr.Errors.HasErrors)
                {
                    // Every compiler message, warnings included, is appended on its own line after
                    // the summary text.
                    string errors = string.Empty;
                    foreach (CompilerError error in cr.Errors)
                        errors += Environment.NewLine + error.ToString();
                    throw new ApplicationException("Failed to compile assembly from source!" + errors);
                }
            }
        }

        public void Draw()
        {
            // Called with no arguments and the return value discarded; an exception inside the
            // proxy method arrives wrapped in TargetInvocationException.
            _DrawMethod.Invoke(_subassemblyProxy, null);
        }

        public void GetLogicalNames()
        {
            // Uses the same forwarding pattern as Draw, so any value the proxy returns is dropped.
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

        #endregion // Methods
    }
}

#pragma warning restore 1591
