// Stand-in for the maker's Zenvitor.Utils.VideoGrabber.DetectedVideoInfo: what the grabber engine
// found out about a detected video. The program only hands it on (null from its own callers).
namespace Zenvitor.Utils.VideoGrabber
{
    public class DetectedVideoInfo
    {
    }
}
