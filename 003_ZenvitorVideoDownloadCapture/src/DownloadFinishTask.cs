namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// Action after all downloads finish; stored as its int value in AppSettings.DownloadFinishTask.
    /// </summary>
    public enum DownloadFinishTask
    {
        None = 0,
        Shutdown = 1,
        Sleep = 2,
        Lock = 3,
        Quit = 4,
    }
}
