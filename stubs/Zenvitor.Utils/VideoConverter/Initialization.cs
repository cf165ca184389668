// Stand-in for the maker's Zenvitor.Utils.VideoConverter engine lifetime (Initialization): the
// converter works through 001's FFmpeg binding, which is set up here once (without SDL: the
// stand-in plays nothing) and released at exit.
using Zenvitor.Media.FFMpeg;

namespace Zenvitor.Utils.VideoConverter
{
    public static class Initialization
    {
        /// <summary>
        /// Below zero when FFmpeg could not be set up.
        /// </summary>
        public static int Initialize()
        {
            return CommonClass.InitFFMpegDll(false);
        }

        public static void UnInitialize()
        {
            CommonClass.FFMpegQuit();
        }
    }
}
