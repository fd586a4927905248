// Stand-in for the Civil 3D host program (a CAD system, not rebuilt). It does only what this
// project's code needs of its host:
//   Civil3D.exe LIBRARY CLASS           inserts and draws a subassembly: creates the class by name,
//                                       as the host does, and calls its four methods in the host's
//                                       order;
//   Civil3D.exe DRAWING PLUGIN COMMAND  opens the drawing (the API stand-in's text format) as the
//                                       active document, loads the plug-in, runs the command, runs
//                                       the message loop until the window that opened is closed,
//                                       then prints the drawing.
// An exception ends it with its message and a non-zero exit.
using System;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.Runtime;

static class Program
{
    static void Main(string[] args)
    {
        if (args.Length == 2)
        {
            Type subassembly = Assembly.LoadFrom(args[0]).GetType(args[1], true);
            object instance = Activator.CreateInstance(subassembly);
            foreach (string call in new[] { "GetLogicalNames", "GetInputParameters", "GetOutputParameters", "Draw" })
                subassembly.GetMethod(call).Invoke(instance, null);
            return;
        }
        var document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Open(args[0]);
        MethodInfo command = Assembly.LoadFrom(args[1]).GetTypes().SelectMany(type => type.GetMethods())
            .First(method => method.GetCustomAttributes<CommandMethodAttribute>().Any(attribute => attribute.GlobalName == args[2]));
        command.Invoke(command.IsStatic ? null : Activator.CreateInstance(command.DeclaringType), null);
        System.Windows.Forms.Application.Run(System.Windows.Forms.Application.OpenForms[0]);
        Console.Write(document.Database);
    }
}
