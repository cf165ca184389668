// Stand-in for the maker's passive download engine (LibDownload): the job, report and listener
// types it shares with the program. They live in the global namespace so that both the
// downloaders (using LibDownload;) and VDCMainForm see them once. See DownloadEngine.cs.
using System;
using Zenvitor.Net.Video;

/// <summary>
/// One download job handed to LibDownload.DownloadEngine: what to fetch (RealUrl, with the
/// captured Request header lines), how (VideoType) and where (OutFile).
/// </summary>
public class VideoDownloadInformation : IDisposable, IEquatable<VideoDownloadInformation>
{
    private string _url;

    /// <summary>Page or original address; a restored job has only RealUrl, which then stands in.</summary>
    public string Url
    {
        get { return _url ?? RealUrl; }
        set { _url = value; }
    }

    /// <summary>Address the engine fetches.</summary>
    public string RealUrl { get; set; }

    /// <summary>File the engine writes; for HLS the segments go beside it.</summary>
    public string OutFile { get; set; }

    public enumProtocolType VideoType { get; set; }

    /// <summary>Expected size in MB.</summary>
    public double Size { get; set; }

    /// <summary>Captured request: request line and header lines, one per line.</summary>
    public string Request { get; set; }

    /// <summary>Captured response: status line and header lines, one per line.</summary>
    public string Response { get; set; }

    /// <summary>Ends a running job of this information without a report.</summary>
    public void Dispose()
    {
        LibDownload.DownloadEngine.Cancel(this);
    }

    /// <summary>Two jobs are the same when they fetch the same address the same way.</summary>
    public bool Equals(VideoDownloadInformation other)
    {
        return !ReferenceEquals(other, null)
            && string.Equals(RealUrl, other.RealUrl, StringComparison.OrdinalIgnoreCase)
            && VideoType == other.VideoType;
    }

    public override bool Equals(object obj)
    {
        return Equals(obj as VideoDownloadInformation);
    }

    public override int GetHashCode()
    {
        return ((RealUrl ?? string.Empty).ToLowerInvariant().GetHashCode() * 397) ^ VideoType.GetHashCode();
    }
}

/// <summary>One progress report of a LibDownload job.</summary>
public class VideoDownloadStatus
{
    public enum DownloadStatus
    {
        Unknown,
        Downloading,
        Stopping,
        Done,
        Fail
    }

    public DownloadStatus Status { get; set; }

    /// <summary>The reporting job's RealUrl.</summary>
    public string Url { get; set; }

    /// <summary>MB: the expected total when known, otherwise what is downloaded so far.</summary>
    public double Size { get; set; }

    /// <summary>0..1, or 0 when unknown.</summary>
    public double Progress { get; set; }

    /// <summary>The job's OutFile; for HLS the segment files written so far, joined by '?'.</summary>
    public string OutFile { get; set; }
}

/// <summary>A receiver of LibDownload reports, registered with DownloadEngine.Register.</summary>
public interface ILibDownloader
{
    bool IsMyUrl(string url);

    void UpdateDownloadStatus(VideoDownloadStatus status);
}
