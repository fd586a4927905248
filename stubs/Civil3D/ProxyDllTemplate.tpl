// Stand-in for the host's subassembly runtime template (the host is a CAD system, not rebuilt).
// A subassembly fills in its class name, XAML file name and version, and compiles this into its
// proxy library; each method prints one line saying which call reached which proxy.
using System;

namespace Autodesk.SubassemblyComposer.CivilRuntime
{
    public class %SubassemblyClassName_Proxy%
    {
        const string Names = "%SubassemblyClassName_Proxy% %XamlFileName_Proxy%.xaml %Version_Proxy%";

        public void GetLogicalNames() { Console.WriteLine("GetLogicalNames " + Names); }
        public void GetInputParameters() { Console.WriteLine("GetInputParameters " + Names); }
        public void GetOutputParameters() { Console.WriteLine("GetOutputParameters " + Names); }
        public void Draw() { Console.WriteLine("Draw " + Names); }
    }
}
