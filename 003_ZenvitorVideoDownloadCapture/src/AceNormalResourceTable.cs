/*
 * Supplies the normal variant of the resource table by overriding the image and icon properties of
 * VdcNormalResourceTable with ResourceBelraRio entries. Its four images differ from the large
 * table's, while its three icons are the same ones that table returns.
 */
using Zenvitor.VideoDownloadCapture.Resource;
using System.Drawing;
namespace Zenvitor.VideoDownloadCapture
{
    class AceNormalResourceTable : VdcNormalResourceTable
    {
        public override Image HeaderIcon
        {
            get { return ResourceBelraRio.logo33; }
        }
        public override Image LogoAbout
        {
            get { return ResourceBelraRio.logo124; }
        }
        public override Image ShowMainWinMenuNormal
        {
            get { return ResourceBelraRio.logo16; }
        }
        /// <summary>
        /// As in the large table, the hover and normal states share one image.
        /// </summary>
        public override Image ShowMainWinMenuHover
        {
            get { return ResourceBelraRio.logo16; }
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
