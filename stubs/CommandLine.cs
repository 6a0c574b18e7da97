// Stand-in for the CAD host's command line: loads one plug-in as NETLOAD would, then runs the
// commands typed on standard input. It has one drawing command of its own, PLINE.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;

namespace CadHost
{
    public static class CommandLine
    {
        public static void Main(string[] args) => Run(args[0], Console.In, Console.Out);

        /// <summary>Runs the typed commands against a new, empty drawing until the input ends.</summary>
        public static void Run(string pluginPath, TextReader input, TextWriter output)
        {
            var db = new Database();
            var ed = new Editor(input, output);
            HostApplicationServices.WorkingDatabase = db;
            Application.DocumentManager.MdiActiveDocument = new Document { Editor = ed };
            CivilApplication.ActiveDocument = new CivilDocument { Database = db };

            var commands = new Dictionary<string, Action>(StringComparer.OrdinalIgnoreCase) { ["PLINE"] = () => Pline(db, ed) };
            foreach (Type type in Assembly.LoadFrom(pluginPath).GetExportedTypes())
            {
                foreach (MethodInfo method in type.GetMethods())
                {
                    var attribute = method.GetCustomAttribute<CommandMethodAttribute>();
                    // A new instance of the command's class is made on every call here, whereas
                    // AutoCAD keeps one instance per document for instance command methods, so
                    // fields do not carry over between commands in this stub.
                    if (attribute != null) commands[attribute.GlobalName] = () => method.Invoke(Activator.CreateInstance(type), null);
                }
            }

            for (string line; (line = input.ReadLine()) != null;)
            {
                if ((line = line.Trim()).Length == 0) continue;
                if (!commands.TryGetValue(line, out Action command))
                {
                    output.WriteLine("Unknown command \"" + line + "\"");
                    continue;
                }
                var before = new HashSet<long>(db.Objects.Keys);
                try { command(); }
                catch (System.Exception e)
                {
                    System.Exception thrown = (e as TargetInvocationException)?.InnerException ?? e;
                    output.WriteLine("Error: " + thrown.GetType().FullName + ": " + thrown.Message);
                }
                foreach (var added in db.Objects.Where(o => !before.Contains(o.Key)))
                {
                    output.WriteLine("Added " + added.Key.ToString("X") + " " + added.Value.GetType().Name + " " + added.Value.Name);
                }
            }
        }

        /// <summary>Reads "x,y" vertices, one a line, up to an empty line, and adds a polyline.</summary>
        static void Pline(Database db, Editor ed)
        {
            var pline = new Polyline();
            ed.WriteMessage("Vertices as x,y, one a line; an empty line ends:");
            for (string line; !string.IsNullOrWhiteSpace(line = ed.Input.ReadLine());)
            {
                double[] xy = line.Split(',').Select(n => double.Parse(n, CultureInfo.InvariantCulture)).ToArray();
                pline.Vertices.Add(new Point3d(xy[0], xy[1], 0));
            }
            db.Add(pline);
        }
    }
}
