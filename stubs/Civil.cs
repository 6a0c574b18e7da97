// Stand-in for the civil layer of the CAD host's .NET API: alignments held in the stand-in's drawing,
// their geometry worked out in the plane, with only the members that the plug-ins call.
using System;
using System.Collections;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Exception = Autodesk.AutoCAD.Runtime.Exception;

namespace Autodesk.Civil
{
    public enum SpiralType { Clothoid }
}

namespace Autodesk.Civil.ApplicationServices
{
    using Autodesk.Civil.Land.DatabaseServices.Styles;

    public class CivilDocument
    {
        internal Database Database;
        public CivilStyles Styles => new CivilStyles { AlignmentStyles = new AlignmentStyleCollection(Database) };
    }

    public class CivilStyles
    {
        public AlignmentStyleCollection AlignmentStyles { get; internal set; }
    }

    public static class CivilApplication
    {
        public static CivilDocument ActiveDocument { get; internal set; }
    }
}

namespace Autodesk.Civil.Land.DatabaseServices
{
    using Autodesk.Civil.ApplicationServices;

    public enum AlignmentEntityType { Line, Arc, Spiral }
    public enum CurveParamType { Radius }
    public enum CurveType { FreeCurve, PI_Curve }
    public enum SpiralCurveType { OutCurve }

    public class PolylineOptions
    {
        public bool AddCurvesBetweenTangents { get; set; }
        public bool EraseExistingEntities { get; set; }
        public ObjectId PlineId { get; set; }
    }

    public class Alignment : DBObject
    {
        /// <summary>The radius of each arc that a polyline's alignment puts between two lines.</summary>
        internal const double DefaultCurveRadius = 10;

        public AlignmentEntityCollection Entities { get; } = new AlignmentEntityCollection();

        /// <summary>Adds an empty alignment; its name must be new to the drawing.</summary>
        public static ObjectId Create(CivilDocument document, string alignmentName, string siteName, string layerName, string styleName, string labelSetName)
            => Add(document.Database, alignmentName).Id;

        static Alignment Add(Database db, string alignmentName)
        {
            if (db.Named<Alignment>(alignmentName) != null) throw new Exception("An alignment named " + alignmentName + " already exists");
            var alignment = new Alignment { Name = alignmentName };
            db.Add(alignment);
            return alignment;
        }

        /// <summary>Makes an alignment of the polyline's segments, with an arc at each bend if asked.</summary>
        public static ObjectId Create(CivilDocument document, PolylineOptions polylineOptions, string alignmentName, string siteName, string layerName, string styleName, string labelSetName)
        {
            // This stub ignores the site, layer, style and label set names, whereas the real Civil
            // API uses them to place and style the new alignment.
            document.Database.Objects.TryGetValue(polylineOptions.PlineId.Handle, out DBObject obj);
            if (!(obj is Polyline pline)) throw new Exception("PlineId names no polyline");
            Alignment alignment = Add(document.Database, alignmentName);
            AlignmentEntityCollection entities = alignment.Entities;
            List<Point3d> v = pline.Vertices;
            Point3d start = v[0];
            for (int i = 1; i < v.Count; i++)
            {
                Point3d end = v[i], next = v[i];
                double turn = 0;
                if (polylineOptions.AddCurvesBetweenTangents && i + 1 < v.Count)
                {
                    double a1 = Math.Atan2(v[i].Y - v[i - 1].Y, v[i].X - v[i - 1].X), a2 = Math.Atan2(v[i + 1].Y - v[i].Y, v[i + 1].X - v[i].X);
                    turn = Math.Abs(Math.IEEERemainder(a2 - a1, 2 * Math.PI));
                    double t = DefaultCurveRadius * Math.Tan(turn / 2);
                    end = new Point3d(v[i].X - t * Math.Cos(a1), v[i].Y - t * Math.Sin(a1), 0);
                    next = new Point3d(v[i].X + t * Math.Cos(a2), v[i].Y + t * Math.Sin(a2), 0);
                }
                entities.AddFixedLine(start, end);
                if (turn > 1e-9) entities.Add(new AlignmentArc(end, next, DefaultCurveRadius));
                start = next;
            }
            if (polylineOptions.EraseExistingEntities) document.Database.Erase(polylineOptions.PlineId);
            return alignment.Id;
        }
    }

    /// <summary>The entities in their order along the alignment.</summary>
    public class AlignmentEntityCollection : IEnumerable<AlignmentEntity>
    {
        readonly List<AlignmentEntity> list = new List<AlignmentEntity>();
        int lastId;

        internal T Add<T>(T entity) where T : AlignmentEntity => Insert(list.Count, entity);

        T Insert<T>(int index, T entity) where T : AlignmentEntity
        {
            entity.EntityId = ++lastId;
            list.Insert(index, entity);
            return entity;
        }

        AlignmentEntity Find(int entityId) => list.Find(e => e.EntityId == entityId) ?? throw new Exception("The alignment has no entity " + entityId);

        /// <summary>
        /// The curve and spiral adders below ignore their curve type, parameter type, option and
        /// spiral type arguments and always build a circular arc or a clothoid, whereas the real
        /// Civil API acts on these arguments.
        /// </summary>
        int After(int entityId) => list.IndexOf(Find(entityId)) + 1;

        public AlignmentLine AddFixedLine(Point3d startPoint, Point3d endPoint) => Add(new AlignmentLine(startPoint, endPoint));

        /// <summary>An arc of the given radius from the end of one entity to the start of the other.</summary>
        public AlignmentArc AddFreeCurve(int previousEntityId, int nextEntityId, double value, CurveParamType paramType, bool option, CurveType curveType)
            => Insert(After(previousEntityId), new AlignmentArc(Find(previousEntityId).End, Find(nextEntityId).Start, value));

        /// <summary>An arc of the given radius from the end of the previous entity to the given point.</summary>
        public AlignmentArc AddFloatingCurve(int previousEntityId, Point3d passThroughPoint, double radius, bool option, CurveType curveType)
            => Insert(After(previousEntityId), new AlignmentArc(Find(previousEntityId).End, passThroughPoint, radius));

        /// <summary>A clothoid between the two points whose radius goes from the first value to the second.</summary>
        public AlignmentSpiral AddFixedSpiral(int previousEntityId, Point3d startPoint, Point3d endPoint, double radiusIn, double radiusOut, SpiralCurveType spiralCurveType, bool option, SpiralType spiralType)
            => Insert(After(previousEntityId), new AlignmentSpiral(startPoint, endPoint, radiusIn, radiusOut));

        public IEnumerator<AlignmentEntity> GetEnumerator() => list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public abstract class AlignmentEntity
    {
        internal readonly Point3d Start, End;
        internal AlignmentEntity(Point3d start, Point3d end) { Start = start; End = end; }
        internal double Chord => Math.Sqrt((End.X - Start.X) * (End.X - Start.X) + (End.Y - Start.Y) * (End.Y - Start.Y));

        public int EntityId { get; internal set; }
        public abstract AlignmentEntityType EntityType { get; }
    }

    public class AlignmentLine : AlignmentEntity
    {
        internal AlignmentLine(Point3d start, Point3d end) : base(start, end) { }
        public override AlignmentEntityType EntityType => AlignmentEntityType.Line;
        public double Length => Chord;
    }

    public class AlignmentArc : AlignmentEntity
    {
        readonly double radius;

        internal AlignmentArc(Point3d start, Point3d end, double radius) : base(start, end)
        {
            if (Chord > 2 * radius) throw new Exception("An arc of radius " + radius + " cannot span its two points");
            this.radius = radius;
        }

        public override AlignmentEntityType EntityType => AlignmentEntityType.Arc;
        public double Length => 2 * radius * Math.Asin(Chord / (2 * radius));
    }

    public class AlignmentSpiral : AlignmentEntity
    {
        /// <summary>Finds the length at which a clothoid with these end radii spans the chord.</summary>
        internal AlignmentSpiral(Point3d start, Point3d end, double radiusIn, double radiusOut) : base(start, end)
        {
            double low = Chord, high = Chord;
            for (int i = 0; SpanOf(high, 1 / radiusIn, 1 / radiusOut) < Chord; i++)
            {
                if (i == 20) throw new Exception("A spiral with these radii cannot span its two points");
                low = high;
                high *= 2;
            }
            for (int i = 0; i < 60; i++)
            {
                double mid = (low + high) / 2;
                if (SpanOf(mid, 1 / radiusIn, 1 / radiusOut) < Chord) low = mid; else high = mid;
            }
            Length = (low + high) / 2;
        }

        public override AlignmentEntityType EntityType => AlignmentEntityType.Spiral;
        public double Length { get; }

        /// <summary>The straight distance between the ends of a clothoid of this length and end curvatures.</summary>
        static double SpanOf(double length, double curvatureIn, double curvatureOut)
        {
            const int steps = 400;
            double x = 0, y = 0, ds = length / steps;
            for (int i = 0; i < steps; i++)
            {
                double s = (i + 0.5) * ds, heading = curvatureIn * s + (curvatureOut - curvatureIn) * s * s / (2 * length);
                x += Math.Cos(heading) * ds;
                y += Math.Sin(heading) * ds;
            }
            return Math.Sqrt(x * x + y * y);
        }
    }
}

namespace Autodesk.Civil.Land.DatabaseServices.Styles
{
    using Autodesk.AutoCAD.Colors;

    public enum AlignmentDisplayStyleType { Text, Rail, Geometry }

    /// <summary>The drawing's alignment styles, found by name.</summary>
    public class AlignmentStyleCollection
    {
        readonly Database db;
        internal AlignmentStyleCollection(Database db) { this.db = db; }

        public ObjectId Item(string name) => (db.Named<AlignmentStyle>(name) ?? throw new Exception("No alignment style is named " + name)).Id;

        public ObjectId Add(string name) => db.Add(new AlignmentStyle { Name = name });
    }

    public class AlignmentStyle : DBObject
    {
        internal readonly Dictionary<AlignmentDisplayStyleType, DisplayStyle> Model = new Dictionary<AlignmentDisplayStyleType, DisplayStyle>(), Plan = new Dictionary<AlignmentDisplayStyleType, DisplayStyle>();

        public DisplayStyle GetDisplayStyleModel(AlignmentDisplayStyleType type) => Of(Model, type);
        public DisplayStyle GetDisplayStylePlan(AlignmentDisplayStyleType type) => Of(Plan, type);
        public bool EnableRadiusSnap { get; set; }
        public double RadiusSnapValue { get; set; }

        static DisplayStyle Of(Dictionary<AlignmentDisplayStyleType, DisplayStyle> view, AlignmentDisplayStyleType type)
        {
            if (!view.TryGetValue(type, out DisplayStyle style)) view[type] = style = new DisplayStyle();
            return style;
        }
    }

    /// <summary>How one part of an alignment shows in one view; a new one is shown, in no set color.</summary>
    public class DisplayStyle
    {
        public bool Visible { get; set; } = true;
        public Color Color { get; set; }
    }
}
