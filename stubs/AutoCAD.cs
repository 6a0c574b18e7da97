// Stand-in for the CAD host's .NET API: a plain drawing held in memory, with only the members that
// the plug-ins call. It is not the host and draws nothing.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("AlignmentSample01CS.Tests")]
[assembly: InternalsVisibleTo("AlignmentSample01.Tests")]

namespace Autodesk.AutoCAD.Runtime
{
    [AttributeUsage(AttributeTargets.Method)]
    public class CommandMethodAttribute : Attribute
    {
        public CommandMethodAttribute(string globalName) { GlobalName = globalName; }
        public string GlobalName { get; }
    }

    public class Exception : System.Exception
    {
        public Exception(string message) : base(message) { }
    }
}

namespace Autodesk.AutoCAD.Geometry
{
    /// <summary>A point; the stand-in works in plan, so its height is not kept.</summary>
    public struct Point3d
    {
        public Point3d(double x, double y, double z) { X = x; Y = y; }
        public double X { get; }
        public double Y { get; }
    }
}

namespace Autodesk.AutoCAD.Colors
{
    public class Color
    {
        internal byte Red, Green, Blue;
        public static Color FromRgb(byte red, byte green, byte blue) => new Color { Red = red, Green = green, Blue = blue };
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public struct ObjectId
    {
        internal readonly long Handle;
        internal ObjectId(long handle) { Handle = handle; }
        public static readonly ObjectId Null;
        public bool IsNull => Handle == 0;
        public bool IsValid => Handle != 0;
        public static bool operator ==(ObjectId a, ObjectId b) => a.Handle == b.Handle;
        public static bool operator !=(ObjectId a, ObjectId b) => a.Handle != b.Handle;
        public override bool Equals(object obj) => obj is ObjectId id && id == this;
        public override int GetHashCode() => Handle.GetHashCode();
    }

    public enum OpenMode { ForRead, ForWrite }

    public abstract class DBObject
    {
        internal ObjectId Id;
        internal string Name;
    }

    public class Polyline : DBObject
    {
        internal readonly List<Geometry.Point3d> Vertices = new List<Geometry.Point3d>();
    }

    /// <summary>The drawing: its objects by handle, and the undo log of the open transaction.</summary>
    public class Database
    {
        internal readonly SortedDictionary<long, DBObject> Objects = new SortedDictionary<long, DBObject>();
        internal Transaction Current;
        long lastHandle;

        public Database() { TransactionManager = new TransactionManager(this); }
        public TransactionManager TransactionManager { get; }

        internal ObjectId Add(DBObject obj)
        {
            obj.Id = new ObjectId(++lastHandle);
            Objects.Add(obj.Id.Handle, obj);
            Current?.Undo.Add(() => Objects.Remove(obj.Id.Handle));
            return obj.Id;
        }

        /// <summary>The object of this kind with this name, or null.</summary>
        internal T Named<T>(string name) where T : DBObject => Objects.Values.OfType<T>().FirstOrDefault(o => o.Name == name);

        internal void Erase(ObjectId id)
        {
            DBObject obj = Objects[id.Handle];
            Objects.Remove(id.Handle);
            Current?.Undo.Add(() => Objects.Add(id.Handle, obj));
        }
    }

    public class TransactionManager
    {
        readonly Database db;
        internal TransactionManager(Database db) { this.db = db; }
        /// <summary>
        /// Starting a transaction here replaces any open one as the database's current transaction,
        /// while AutoCAD nests a new transaction inside the one already open.
        /// </summary>
        public Transaction StartTransaction() => db.Current = new Transaction(db);
    }

    /// <summary>Commit keeps what the drawing went through; Abort, or Dispose without Commit, undoes it.</summary>
    public class Transaction : IDisposable
    {
        internal readonly List<Action> Undo = new List<Action>();
        readonly Database db;
        bool ended;

        internal Transaction(Database db) { this.db = db; }

        /// <summary>
        /// This stub ignores the open mode, so an object got ForRead can still be changed, unlike
        /// AutoCAD, which throws when an object that is not open for write is modified.
        /// </summary>
        public DBObject GetObject(ObjectId id, OpenMode mode)
        {
            if (!db.Objects.TryGetValue(id.Handle, out DBObject obj)) throw new Runtime.Exception("No object has handle " + id.Handle.ToString("X"));
            return obj;
        }

        public void Commit() => End();

        public void Abort()
        {
            for (int i = Undo.Count - 1; i >= 0; i--) Undo[i]();
            End();
        }

        public void Dispose() { if (!ended) Abort(); }

        void End()
        {
            ended = true;
            db.Current = null;
        }
    }

    public static class HostApplicationServices
    {
        public static Database WorkingDatabase { get; internal set; }
    }
}

namespace Autodesk.AutoCAD.EditorInput
{
    using System.IO;
    using Autodesk.AutoCAD.DatabaseServices;

    public enum PromptStatus { OK, Cancel, Error }

    public class PromptEntityOptions
    {
        public PromptEntityOptions(string message) { Message = message; }
        public string Message { get; }
    }

    public class PromptEntityResult
    {
        public PromptStatus Status { get; internal set; }
        public ObjectId ObjectId { get; internal set; }
    }

    /// <summary>The command line: messages go to the output, prompts read the next input line.</summary>
    public class Editor
    {
        internal readonly TextReader Input;
        internal readonly TextWriter Output;
        internal Editor(TextReader input, TextWriter output) { Input = input; Output = output; }

        public void WriteMessage(string message) => Output.WriteLine(message);

        /// <summary>Reads a handle: an empty line cancels; a handle that names nothing is an error.</summary>
        public PromptEntityResult GetEntity(PromptEntityOptions options)
        {
            WriteMessage(options.Message);
            // The user types the object's hexadecimal handle here instead of picking it in the
            // drawing, as AutoCAD's GetEntity does.
            string line = Input.ReadLine()?.Trim();
            if (string.IsNullOrEmpty(line)) return new PromptEntityResult { Status = PromptStatus.Cancel };
            bool found = long.TryParse(line, System.Globalization.NumberStyles.HexNumber, null, out long handle)
                && HostApplicationServices.WorkingDatabase.Objects.ContainsKey(handle);
            return found ? new PromptEntityResult { Status = PromptStatus.OK, ObjectId = new ObjectId(handle) }
                         : new PromptEntityResult { Status = PromptStatus.Error };
        }
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    using Autodesk.AutoCAD.EditorInput;

    public class Document
    {
        public Editor Editor { get; internal set; }
    }

    public class DocumentCollection
    {
        public Document MdiActiveDocument { get; internal set; }
    }

    public static class Application
    {
        public static DocumentCollection DocumentManager { get; } = new DocumentCollection();
    }
}
