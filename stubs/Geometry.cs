// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.Geometry): points, vectors and displacements only,
// since the stand-in's block references are neither rotated nor scaled.
namespace Autodesk.AutoCAD.Geometry
{
    public struct Vector3d
    {
        public Vector3d(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
    }

    public struct Point3d
    {
        public Point3d(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
        public Vector3d GetAsVector() => new Vector3d(X, Y, Z);
        public Vector3d GetVectorTo(Point3d point) => new Vector3d(point.X - X, point.Y - Y, point.Z - Z);
        public Point3d TransformBy(Matrix3d transform) => new Point3d(X + transform.Offset.X, Y + transform.Offset.Y, Z + transform.Offset.Z);
    }

    /// <summary>A transform that moves by an offset; the stand-in needs no other.</summary>
    public struct Matrix3d
    {
        internal Vector3d Offset;
        public static Matrix3d Displacement(Vector3d vector) => new Matrix3d { Offset = vector };
    }
}
