/*
 * Supplies the large variant of the resource table by overriding seven image and icon properties
 * of VdcLargeResourceTable with entries from ResourceBelraRio. Each getter returns the resource
 * directly, with no caching or selection logic.
 */
using Zenvitor.VideoDownloadCapture.Resource;
using System.Drawing;
namespace Zenvitor.VideoDownloadCapture
{
    class AceLargeResourceTable : VdcLargeResourceTable
    {
        public override Image HeaderIcon
        {
            get { return ResourceBelraRio.logo66; }
        }
        public override Image LogoAbout
        {
            get { return ResourceBelraRio.logo248; }
        }
        public override Image ShowMainWinMenuNormal
        {
            get { return ResourceBelraRio.logo32; }
        }
        /// <summary>
        /// Returns the same image as ShowMainWinMenuNormal, so the normal and hover states of that
        /// menu item look identical.
        /// </summary>
        public override Image ShowMainWinMenuHover
        {
            get { return ResourceBelraRio.logo32; }
        }
        public override Icon AppIcon
        {
            get { return ResourceBelraRio.ico_belrario; }
        }
        public override Icon RecordingIcon
        {
            get { return ResourceBelraRio.ico_rec_recording_belrario; }
        }
        public override Icon PausedIcon
        {
            get { return ResourceBelraRio.ico_rec_paused_belrario; }
        }
    }
}
