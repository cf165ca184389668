/*
 * Stand-in for the maker's screen-recorder engine lifetime (Zenvitor.Utils.ScreenRecorder.RecordEnv).
 * InitRecorder takes the capture options; UninitRecorder finishes a running recording
 * (stop type Exit) and waits for it to be written.
 */
using Zenvitor.Utils.Record;

namespace Zenvitor.Utils.ScreenRecorder
{
    public static class RecordEnv
    {
        /// <summary>Whether the mouse pointer is drawn into the recording.</summary>
        internal static bool CaptureCursor { get; private set; } = true;

        /// <summary>
        /// captureVideo and captureAudio are accepted, but this stand-in always records the display
        /// only (no sound).
        /// </summary>
        public static void InitRecorder(bool captureVideo, bool captureAudio, bool captureCursor)
        {
            CaptureCursor = captureCursor;
        }

        public static void UninitRecorder()
        {
            Rec.Stop(enumRecStopType.Exit);
            Rec.WaitIdle(60000);
        }
    }
}
