// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.Runtime): only what this project calls.
namespace Autodesk.AutoCAD.Runtime
{
    /// <summary>Implemented by a plug-in's start class; the host calls Initialize on load and Terminate on unload.</summary>
    public interface IExtensionApplication
    {
        void Initialize();
        void Terminate();
    }

    /// <summary>Base of the wrapped objects. Here each object is its own wrapper, so two wrappers are equal when they are the same object.</summary>
    public abstract class DisposableWrapper : System.IDisposable
    {
        public void Dispose() { }
        public static bool operator ==(DisposableWrapper a, DisposableWrapper b) => ReferenceEquals(a, b);
        public static bool operator !=(DisposableWrapper a, DisposableWrapper b) => !ReferenceEquals(a, b);
        public override bool Equals(object obj) => ReferenceEquals(this, obj);
        public override int GetHashCode() => base.GetHashCode();
    }

    /// <summary>The class of a drawing object, named as in DXF files.</summary>
    public class RXClass
    {
        internal RXClass(string dxfName) { DxfName = dxfName; }
        public string DxfName { get; }
    }
}
