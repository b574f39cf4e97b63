// The geography type of the SQL Server stand-in (no part of the product): values are kept in SQL Server's own
// serialization of a geography (as SqlGeography.Write gives it and Read takes it), and the methods the code calls
// (x.STIntersects(y), STIsValid, MakeValid, ReorientObject, EnvelopeAngle, STAsText, GEOGRAPHY::Point) are SQLite
// functions geo_<method> over NetTopologySuite, with longitude as x and latitude as y (a plane, as for small zones).
using Microsoft.Data.Sqlite;
using NetTopologySuite.Algorithm;
using NetTopologySuite.Geometries;
using NetTopologySuite.Geometries.Utilities;

namespace SqlServerStandIn;

static class Geography
{
    static readonly GeometryFactory F = new(new PrecisionModel(), 4326);

    public static void Register(SqliteConnection c)
    {
        // GEOGRAPHY::Point in SQL Server rejects a latitude outside -90 to 90, but this stub
        // accepts any value.
        c.CreateFunction("geo_point", (double lat, double lon, long srid) => Write(new Point(lon, lat) { SRID = (int)srid }));
        c.CreateFunction("geo_stintersects", (byte[] a, byte[] b) => a == null || b == null ? null : (object)(Read(a).Intersects(Read(b)) ? 1L : 0L));
        c.CreateFunction("geo_stisvalid", (byte[] a) => a == null ? null : (object)(Read(a).IsValid ? 1L : 0L));
        c.CreateFunction("geo_makevalid", (byte[] a) => a == null ? null : Write(GeometryFixer.Fix(Read(a))));
        c.CreateFunction("geo_reorientobject", (byte[] a) => a == null ? null : Write(Read(a).Reverse()));
        c.CreateFunction("geo_stastext", (byte[] a) => a == null ? null : Read(a).AsText());
        // Above 90 a geography covers more than a hemisphere: a ring that runs clockwise is the world outside it (180).
        c.CreateFunction("geo_envelopeangle", (byte[] a) =>
        {
            if (a == null) return null;
            var g = Read(a);
            if (Enumerable.Range(0, g.NumGeometries).Select(g.GetGeometryN).OfType<Polygon>().Any(p => !Orientation.IsCCW(p.Shell.CoordinateSequence))) return 180.0;
            // SQL Server measures from the envelope's centre to its farthest point on the sphere,
            // while this stub takes half the diagonal of the longitude/latitude box, capped at 90.
            var e = g.EnvelopeInternal;
            return (object)(e.IsNull ? 0.0 : Math.Min(90, Math.Sqrt(e.Width * e.Width + e.Height * e.Height) / 2));
        });
    }

    // Serialization version 1: SRID, version, flags (valid 4, one point 8, one line 16), then points as
    // latitude/longitude, figures (kind, first point), shapes (parent, first figure, OGC type).
    public static Geometry Read(byte[] b)
    {
        var r = new BinaryReader(new MemoryStream(b));
        int srid = r.ReadInt32(); r.ReadByte(); byte flags = r.ReadByte();
        Coordinate P() { var lat = r.ReadDouble(); return new Coordinate(r.ReadDouble(), lat); }
        if ((flags & 8) != 0) return new Point(P()) { SRID = srid };
        if ((flags & 16) != 0) return new LineString(new[] { P(), P() }) { SRID = srid };
        var pts = new Coordinate[r.ReadInt32()];
        for (int i = 0; i < pts.Length; i++) pts[i] = P();
        // Z and M values are skipped and never written back, so they are lost, unlike in
        // SqlGeography.
        if ((flags & 1) != 0) r.BaseStream.Seek(8 * pts.Length, SeekOrigin.Current);
        if ((flags & 2) != 0) r.BaseStream.Seek(8 * pts.Length, SeekOrigin.Current);
        var figs = new int[r.ReadInt32()];
        for (int i = 0; i < figs.Length; i++) { r.ReadByte(); figs[i] = r.ReadInt32(); }
        var shapes = new (int parent, int fig, byte type)[r.ReadInt32()];
        for (int i = 0; i < shapes.Length; i++) shapes[i] = (r.ReadInt32(), r.ReadInt32(), r.ReadByte());
        Coordinate[] Fig(int f) => pts[figs[f]..(f + 1 < figs.Length ? figs[f + 1] : pts.Length)];
        int FigEnd(int s) => Enumerable.Range(s + 1, shapes.Length - s - 1).Select(j => shapes[j].fig).FirstOrDefault(x => x >= 0, figs.Length);
        Geometry Shape(int s)
        {
            var (_, fig, type) = shapes[s];
            var kids = Enumerable.Range(s + 1, shapes.Length - s - 1).Where(j => shapes[j].parent == s).Select(Shape).ToArray();
            return type switch
            {
                1 => fig < 0 ? F.CreatePoint() : F.CreatePoint(Fig(fig)[0]),
                2 => F.CreateLineString(fig < 0 ? Array.Empty<Coordinate>() : Fig(fig)),
                3 => fig < 0 ? F.CreatePolygon() : F.CreatePolygon(F.CreateLinearRing(Fig(fig)), Enumerable.Range(fig + 1, FigEnd(s) - fig - 1).Select(h => F.CreateLinearRing(Fig(h))).ToArray()),
                4 => F.CreateMultiPoint(kids.Cast<Point>().ToArray()),
                5 => F.CreateMultiLineString(kids.Cast<LineString>().ToArray()),
                6 => F.CreateMultiPolygon(kids.Cast<Polygon>().ToArray()),
                _ => F.CreateGeometryCollection(kids)
            };
        }
        var g = shapes.Length == 0 ? F.CreateGeometryCollection() : Shape(0);
        g.SRID = srid;
        return g;
    }

    public static byte[] Write(Geometry g)
    {
        var pts = new List<Coordinate>(); var figs = new List<(byte kind, int at)>(); var shapes = new List<(int parent, int fig, byte type)>();
        void Fig(byte kind, Coordinate[] c) { figs.Add((kind, pts.Count)); pts.AddRange(c); }
        void Add(Geometry x, int parent)
        {
            int me = shapes.Count;
            shapes.Add((parent, x.IsEmpty ? -1 : figs.Count, x switch { Point => 1, LineString => 2, Polygon => 3, MultiPoint => 4, MultiLineString => 5, MultiPolygon => 6, _ => 7 }));
            if (x.IsEmpty) return;
            switch (x)
            {
                case Point or LineString: Fig(1, x.Coordinates); break;
                case Polygon p: Fig(2, p.Shell.Coordinates); foreach (var h in p.Holes) Fig(0, h.Coordinates); break;
                default: for (int i = 0; i < x.NumGeometries; i++) Add(x.GetGeometryN(i), me); break;
            }
        }
        Add(g, -1);
        var ms = new MemoryStream(); var w = new BinaryWriter(ms);
        // Only the valid flag is ever set: a single point or segment is never written in SQL
        // Server's short form flagged 8 or 16.
        w.Write(g.SRID == 0 ? 4326 : g.SRID); w.Write((byte)1); w.Write((byte)(g.IsValid ? 4 : 0));
        w.Write(pts.Count); foreach (var c in pts) { w.Write(c.Y); w.Write(c.X); }
        w.Write(figs.Count); foreach (var (kind, at) in figs) { w.Write(kind); w.Write(at); }
        w.Write(shapes.Count); foreach (var (parent, fig, type) in shapes) { w.Write(parent); w.Write(fig); w.Write(type); }
        return ms.ToArray();
    }
}
