// Stand-in for the maker's UDP hook of the grabber (namespace
// Zenvitor.Utils.VideoGrabber.Utilities.UdpHooker). The program imports the namespace and calls
// nothing in it; this type only makes the namespace exist.
namespace Zenvitor.Utils.VideoGrabber.Utilities.UdpHooker
{
    public static class UdpHookerService
    {
    }
}
