using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Data.Entity.Spatial;
using System.Data.SqlTypes;
using System.IO;
using System.Reflection;
using System.Runtime.ExceptionServices;
using Castle.DynamicProxy;
using Microsoft.SqlServer.Types;
using NetTopologySuite.Geometries;
using NetTopologySuite.IO;

namespace ZalsaLio.EntityFramework.SqlServerTypes
{
    /// <summary>
    /// Where Microsoft.SqlServer.Types has no native library (under Mono its validation of a parsed shape throws
    /// PlatformNotSupportedException), DbGeography.FromText reads the text with NetTopologySuite and builds the
    /// SqlGeography from SQL Server's serialization of it, which SqlGeography reads without the native library.
    /// Every other spatial call goes on to Entity Framework's SQL Server spatial services as before.
    /// </summary>
    public class ManagedGeography : IInterceptor
    {
        static bool _registered;
        readonly DbSpatialServices _inner;

        ManagedGeography(DbSpatialServices inner) => _inner = inner;

        public static void Register()
        {
            if (_registered) return;
            _registered = true;
            try
            {
                DbConfiguration.Loaded += (s, e) => e.ReplaceService<DbSpatialServices>((inner, key) =>
                    inner == null ? null : (DbSpatialServices)new ProxyGenerator().CreateClassProxy(typeof(DbSpatialServices), new ManagedGeography(inner)));
            }
            catch (InvalidOperationException) { } // Entity Framework is already in use: its spatial services stay as they are.
        }

        public void Intercept(IInvocation invocation)
        {
            try { invocation.ReturnValue = invocation.Method.Invoke(_inner, invocation.Arguments); }
            catch (TargetInvocationException e)
            {
                var native = false;
                for (var x = e.InnerException; x != null; x = x.InnerException) native |= x is PlatformNotSupportedException;
                if (!native || invocation.Method.Name != nameof(DbSpatialServices.GeographyFromText)) ExceptionDispatchInfo.Capture(e.InnerException).Throw();
                var srid = invocation.Arguments.Length > 1 ? (int)invocation.Arguments[1] : DbGeography.DefaultCoordinateSystemId;
                var geography = SqlGeography.Deserialize(new SqlBytes(Serialize(new WKTReader().Read((string)invocation.Arguments[0]), srid)));
                invocation.ReturnValue = _inner.GeographyFromProviderValue(geography);
            }
        }

        /// <summary>
        /// SQL Server's geography serialization, version 1: SRID, version, flags (4: valid), the points as latitude and
        /// longitude, the figures (2 exterior ring, 0 interior ring, 1 point or line; first point), the shapes (parent,
        /// first figure, OGC type).
        /// </summary>
        static byte[] Serialize(Geometry g, int srid)
        {
            var points = new List<Coordinate>();
            var figures = new List<KeyValuePair<byte, int>>();
            var shapes = new List<Tuple<int, int, byte>>();
            void Figure(byte kind, Coordinate[] c) { figures.Add(new KeyValuePair<byte, int>(kind, points.Count)); points.AddRange(c); }
            void Add(Geometry x, int parent)
            {
                var shapeIndex = shapes.Count;
                shapes.Add(Tuple.Create(parent, x.IsEmpty ? -1 : figures.Count, (byte)(x is Point ? 1 : x is LineString ? 2 : x is Polygon ? 3 : x is MultiPoint ? 4 : x is MultiLineString ? 5 : x is MultiPolygon ? 6 : 7)));
                if (x.IsEmpty) return;
                if (x is Point || x is LineString) Figure(1, x.Coordinates);
                else if (x is Polygon p) { Figure(2, p.Shell.Coordinates); foreach (var h in p.Holes) Figure(0, h.Coordinates); }
                else for (var i = 0; i < x.NumGeometries; i++) Add(x.GetGeometryN(i), shapeIndex);
            }
            Add(g, -1);
            var ms = new MemoryStream();
            var w = new BinaryWriter(ms);
            w.Write(srid); w.Write((byte)1); w.Write((byte)(g.IsValid ? 4 : 0));
            w.Write(points.Count); foreach (var c in points) { w.Write(c.Y); w.Write(c.X); }
            w.Write(figures.Count); foreach (var f in figures) { w.Write(f.Key); w.Write(f.Value); }
            w.Write(shapes.Count); foreach (var s in shapes) { w.Write(s.Item1); w.Write(s.Item2); w.Write(s.Item3); }
            return ms.ToArray();
        }
    }
}
