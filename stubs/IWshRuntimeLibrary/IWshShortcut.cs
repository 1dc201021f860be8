// Stand-in for IWshRuntimeLibrary.IWshShortcut (Windows Script Host COM interop, not served by any registry).
namespace IWshRuntimeLibrary
{
    public interface IWshShortcut
    {
        string FullName { get; }
        string TargetPath { get; set; }
        string Description { get; set; }
        void Save();
    }
}
