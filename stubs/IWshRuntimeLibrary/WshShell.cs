// Stand-in for IWshRuntimeLibrary.WshShell (Windows Script Host COM interop, not served by any registry).
// Only CreateShortcut exists: it gives a shortcut kept as a small text file (see WshShortcut).
namespace IWshRuntimeLibrary
{
    public class WshShell
    {
        /// <summary>The shortcut at PathLink: read back from the file when it exists, new otherwise.</summary>
        public IWshShortcut CreateShortcut(string PathLink)
        {
            return new WshShortcut(PathLink);
        }
    }
}
