// Stand-in for the maker's Zenvitor.Utils.VideoGrabber engine lifetime (Initialization). The real
// engine (an embedded browser with network hooks) can run this program as one of its helper
// processes; that engine does not exist here, so no process is ever a helper.
namespace Zenvitor.Utils.VideoGrabber
{
    public static class Initialization
    {
        /// <summary>
        /// The exit code when this process was started as an engine helper and did its work; -1
        /// (never a helper here) otherwise.
        /// </summary>
        public static int ExecuteProcess()
        {
            return -1;
        }

        public static void UnInitialize()
        {
        }
    }
}
