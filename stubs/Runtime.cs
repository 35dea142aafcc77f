// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.Runtime): only what this project calls.
namespace Autodesk.AutoCAD.Runtime
{
    /// <summary>Implemented by a plug-in's start class; the host calls Initialize on load and Terminate on unload.</summary>
    public interface IExtensionApplication
    {
        void Initialize();
        void Terminate();
    }
}
