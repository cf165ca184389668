/*
 * Hands a prepared VideoDownloadInformation to the LibDownload library, then follows the reports
 * the library sends back through UpdateDownloadStatus. InterStartNew first picks the final output
 * path, a temp folder and the library's own target file, and only then starts the library. Reports
 * update size, progress and status; a Done or Fail report ends the task. For M3U8, the segment
 * files reported while downloading are collected and at the end moved or concatenated into one .ts
 * file; other types go through OnPassiveVideoDownloadDone, which moves the file or converts it to
 * audio. A timer recomputes speed from size and progress, and SaveToXml and LoadFromXml store and
 * restore the task.
 */
using Zenvitor.CommUtilities;
using Zenvitor.Infrastructure.Extension;
using Zenvitor.Net.Video;
using Zenvitor.Utils.VideoConverter;
using Zenvitor.Utils.VideoGrabber.Utilities.UdpHooker;
using LibDownload;
using log4net;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Timers;
using System.Xml.Linq;
using Environment = System.Environment;
using TimeSpan = System.TimeSpan;

namespace Zenvitor.VideoDownloadCapture.Download
{
	/// <summary>
	/// 被动模式下载器
	/// </summary>
	public class VideoDownloaderPassive : VideoDownloader, ILibDownloader
	{
		private ILog log = LogManager.GetLogger(typeof(VideoDownloaderPassive));

		/// <summary>
		/// Environment.TickCount of the last report whose size and progress were applied; 0 means
		/// none has been applied yet.
		/// </summary>
		private int lastPassiveUpdate;
		private VideoDownloadStatus.DownloadStatus lastReportStatus = VideoDownloadStatus.DownloadStatus.Unknown;
		/// <summary>
		/// Segment paths gathered from M3U8 Downloading reports, each kept once in first-seen
		/// order; HandleHlsStatus empties it.
		/// </summary>
		private readonly IList<string> _filesOfM3U8 = new List<string>();
		/// <summary>
		/// The library's task object. Its OutFile is the temp file the library writes to, while
		/// this class's OutFile is the final destination.
		/// </summary>
		private VideoDownloadInformation _videoPassive;
		/// <summary>
		/// Speed is recomputed only when SequenceNumber reaches zero, after which it is reset to
		/// Frequency, so a new baseline is taken once every Frequency ticks.
		/// </summary>
		private SpeedParameters _speedParameters = new SpeedParameters(4);

		public override string RealUrl => _videoPassive == null ? Url : _videoPassive.RealUrl;

		/// <summary>
		/// Gives an empty string rather than null when the library info has no Url.
		/// </summary>
		public override string Url => _videoPassive.Url ?? string.Empty;

		/// <summary>
		/// UnKnow when no library info is attached.
		/// </summary>
		public override enumProtocolType VideoType => _videoPassive == null
			? enumProtocolType.UnKnow
			: _videoPassive.VideoType;

		/// <summary>
		/// video初始化必须是视频下载信息类,里面的信息已经初始化
		/// </summary>
		/// <param name="video"></param>
		public VideoDownloaderPassive(VideoDownloadInformation video, DwonloaderPresetParams dpParams = null) : base(dpParams)
		{
			if (video == null)
			{
				throw new ArgumentNullException("Argument video can not be null");
			}

			_videoPassive = video;

			log.Info("video to _videoPassive : " + video.OutFile);

			// RTMP always uses Mode 0; other types use Mode 1 unless Mode is already 0 and the
			// host (none for an empty address) is not in the exception list.
			if (video.VideoType == enumProtocolType.RTMP)
			{
				Mode = 0;
			}
			else if (Mode == 0 && (string.IsNullOrWhiteSpace(Url) || IsExceptedHost(_videoPassive.Url) == false))
			{
				Mode = 0;
			}
			else
			{
				Mode = 1;
			}

			if (string.IsNullOrWhiteSpace(Url) == false)
			{
				try
				{
					var uriHost = new Uri(Url).ForceCanonical().Host;
					if (string.IsNullOrWhiteSpace(uriHost) == false)
					{
						Source = uriHost.StartsWith("www.") && uriHost.Length > 4 ? uriHost.Substring(4) : uriHost;
					}
				}
				catch { }
			}

			this.AddToLogs($"Passive constructor: {this.VideoType} @ {this.Url} -> {this.FileName}");
		}

		/// <summary>
		/// 比较下载器de
		/// </summary>
		/// <param name="other"></param>
		/// <returns></returns>
		public override bool Equals(VideoDownloader other)
		{
			// Only another passive downloader can be equal, and only when the base fields match
			// and both wrap equal library info objects.
			var targetDownloader = other as VideoDownloaderPassive;
			if (targetDownloader == null)
				return false;

			return base.Equals(other) && Equals(_videoPassive, targetDownloader._videoPassive);
		}

		public override int GetHashCode()
		{
			unchecked
			{
				// Mixes Quality with the info's hash; unchecked lets the multiplication wrap
				// instead of throwing.
				return ((int)Quality * 397) ^ (_videoPassive != null ? _videoPassive.GetHashCode() : 0);
			}
		}

		public bool IsMyUrl(string url)
		{
			// Null or empty never matches; otherwise either the page Url or the RealUrl may match,
			// ignoring case.
			return String.IsNullOrEmpty(url) == false
					&& (String.Equals(url, Url, StringComparison.OrdinalIgnoreCase) || String.Equals(url, RealUrl, StringComparison.OrdinalIgnoreCase));
		}

		/// <summary>
		/// Receives status reports from the library and maps them onto this task's Status, Size,
		/// Progress and end-of-download handling.
		/// </summary>
		public void UpdateDownloadStatus(VideoDownloadStatus status)
		{
			if (_videoPassive == null)
			{
				return;
			}
			log.Info("libdownload  OutFile" + status.OutFile);
			switch (status.Status)
			{
				case VideoDownloadStatus.DownloadStatus.Downloading:
				case VideoDownloadStatus.DownloadStatus.Stopping:
					// Stopping still counts as Downloading here; for M3U8 it also triggers the
					// merge further down.
					Status = DownloadStatus.Downloading;

					// Throttles size and progress updates: with the same status, a report at tick
					// 1000 is applied, one at 1300 is skipped, and one at 1400 is applied. A
					// change of status is always applied.
					if (this.lastReportStatus != status.Status
						|| this.lastPassiveUpdate == 0 || Environment.TickCount - this.lastPassiveUpdate >= 400)
					{
						this.lastReportStatus = status.Status;
						this.lastPassiveUpdate = Environment.TickCount;

						// The library reports size in megabytes, so 2.5 becomes 2,621,440 bytes; a
						// size of zero or less keeps the previous Size.
						Size = status.Size > 0
							? Convert.ToInt64(status.Size * 1024 * 1024)
							: Size;
						// Progress is never taken from BILI reports, and a value that is NaN,
						// infinite, zero or negative leaves the last value in place.
						if (VideoType != enumProtocolType.BILI &&
							double.IsNaN(status.Progress) == false &&
							double.IsInfinity(status.Progress) == false &&
							status.Progress > 0)
						{
							Progress = status.Progress;
						}
					}

					// Segment collection is not throttled and runs on every M3U8 report.
					if (VideoType == enumProtocolType.M3U8)
					{
						if (status.Status == VideoDownloadStatus.DownloadStatus.Downloading)
						{
							if (string.IsNullOrWhiteSpace(status.OutFile) == false)
							{
								// OutFile may carry several paths joined by '?', e.g. "a.ts?b.ts"
								// adds two entries; repeats are skipped.
								status.OutFile.Split("?".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
									.ForEach(s =>
									{
										if (_filesOfM3U8.Contains(s) == false) _filesOfM3U8.Add(s);
									});
							}
						}
						else
						{
							AddToLogs($"Start: end passive. Status={status.Status}, Type=HLS");
							// A Stopping report ends an HLS download by merging whatever segments
							// exist so far.
							HandleHlsStatus();
						}
					}

					break;
				case VideoDownloadStatus.DownloadStatus.Done:
				case VideoDownloadStatus.DownloadStatus.Fail:
					this.AddToLogs($"Start: end passive, downloading. Status={status.Status}, Type={VideoType}");
					// Only a successful M3U8 download goes to the merge; a failed M3U8 takes the
					// common path below.
					if (status.Status == VideoDownloadStatus.DownloadStatus.Done && VideoType == enumProtocolType.M3U8)
					{
						HandleHlsStatus();
					}
					else
					{
						// The timer is stopped, and Speed -1 marks the download as no longer
						// running.
						_timerSpeed.Stop();
						Speed = -1;
						// PassedTime is computed here only if the timer never set it.
						if (this.PassedTime <= TimeSpan.Zero)
						{
							this.PassedTime = System.DateTimeOffset.Now - _timeStart;
						}
						if (status.Status == VideoDownloadStatus.DownloadStatus.Done)
						{
							OnPassiveVideoDownloadDone();

							Progress = 1;
							Status = DownloadStatus.Done;
						}
						else
						{
							Status = DownloadStatus.Failed;
						}
					}
					break;

				default:
					// Any other library status resets the task to None.
					Status = DownloadStatus.None;
					break;
			}

			//如果初次检测出的视频类型为被动查找但系统仍在主动查找，则需要挂起主动查找
			if (VideoType == enumProtocolType.RTMP)
			{
				lock (hookerMutex)
				{
					// Once a report shows progress above zero, the RTMP service suspended in
					// InterStartNew is resumed for this RealUrl; this check runs on every RTMP
					// report, including Done and Fail.
					if (status.Progress > 0 && Zenvitor.Utils.VideoGrabber.Utilities.DetectedRtmpService.Resume(_videoPassive.RealUrl))
					{
						AddToLogs("Resume connect hooker.");
					}
				}
			}
		}

		/// <summary>
		/// Ends an HLS download. With no segment file on disk, it falls back to
		/// OnPassiveVideoDownloadDone. Otherwise it reports Merging, moves a single segment or
		/// concatenates several into OutFile, deletes the temp folder, and sets size, average speed
		/// and the final status.
		/// </summary>
		private void HandleHlsStatus()
		{
			_timerSpeed.Stop();
			if (_filesOfM3U8.Count(File.Exists) <= 0)
			{
				_filesOfM3U8.Clear();
				OnPassiveVideoDownloadDone();
				return;
			}

			Status = DownloadStatus.Merging;
			Progress = 0;

			var status = DownloadStatus.Done;

			// A snapshot of the segments still on disk, in the order they were first reported.
			var files = _filesOfM3U8.Where(File.Exists).ToArray();
			_filesOfM3U8.Clear();

			//更改最终输出路径格式
			if (string.Equals((Path.GetExtension(OutFile) ?? string.Empty).TrimStart('.'), "ts", StringComparison.OrdinalIgnoreCase) == false)
			{
				// 要改成ts
				string extNew = ".ts";

				// E.g. "clip.mp4" becomes "clip.ts", and OutFile gets a path in the download
				// folder that no other task holds in ExistPaths; the lock keeps the check and the
				// reservation together.
				FileName = Path.ChangeExtension(FileName, extNew);
				lock (VideoDownloader.ExistPaths)
				{
					OutFile = AppSettings.DownloadOutputDir.GetValidPath(FileName, extNew, VideoDownloader.ExistPaths.Keys.ToArray());
					VideoDownloader.ExistPaths.TryAdd(OutFile, null);
				}
			}

			if (files.Length == 1)
			{
				try
				{
					var file = new FileInfo(files[0]);
					AddToLogs($"Ending HLS: {file.FullName} -> {OutFile}");
					file.MoveToOverwrite(OutFile);
				}
				catch (Exception ex)
				{
					log.Error("Moving file error: " + ex.Message);
					Exception = new AggregateException(ex);
					status = DownloadStatus.Failed;
				}
			}
			else if (files.Length >= 2)
			{
				AddToLogs($"Ending HLS: {files.Length} files -> {OutFile}");
				// Concatenation progress is written straight into Progress while ConcatVideos
				// runs.
				VideoFileHelper.ConcatVideosProgressCallback callback = progress => this.Progress = progress;
				if (VideoFileHelper.ConcatVideos(OutFile, files, string.Empty, callback) == false)
				{
					status = DownloadStatus.Failed;
				}
			}
			else
			{
				status = DownloadStatus.Failed;
			}

			try
			{
				// The temp folder is removed whether the merge worked or not; a failure to delete
				// is only logged.
				if (Directory.Exists(TempPath))
				{
					Directory.Delete(TempPath, true);
					this.log.InfoFormat("Temp path deleted: {0}.", TempPath);
				}
			}
			catch (Exception ex)
			{
				this.log.ErrorFormat("Error in del temp path: {0}, {1}.", TempPath, ex.Message);
			}

			try
			{
				// If the output cannot be read, Size keeps its previous value.
				Size = new FileInfo(OutFile).Length;
			}
			catch { }

			if (this.PassedTime <= TimeSpan.Zero)
			{
				this.PassedTime = System.DateTimeOffset.Now - _timeStart;
			}

			if (this.PassedTime > TimeSpan.Zero && Size > 0)
			{
				// Average speed in bytes per second: 50,000,000 bytes over 20,000 ms gives
				// 2,500,000.
				Speed = Convert.ToInt64(Size * 1000 / PassedTime.TotalMilliseconds);
			}

			if (status == DownloadStatus.Done)
			{
				Progress = 1.0;
			}

			Status = status;
			if (Status == DownloadStatus.Done)
			{
				SetCompleteTimeAndDuration();
			}
		}

		/// <summary>
		/// Builds the initial task data from the library info. The name is the library file's title
		/// with bad characters removed, replaced by the current FileName title when it is empty or
		/// "detected", and cut to 60 characters; the library file's extension is then added. Size
		/// is long.MinValue when no info exists. Any exception produces a Failed result instead of
		/// a throw.
		/// </summary>
		protected override InitializeResult InterInitialize()
		{
			var taskName = string.Empty;
			var source = string.Empty;
			var size = long.MinValue;
			AggregateException ex = null;

			DownloadStatus status = DownloadStatus.Initialized;

			try
			{
				if (_videoPassive != null)
				{
					var ext = Path.GetExtension(_videoPassive.OutFile);
					var name = FileDirectoryHelper.GetFileTitle(_videoPassive.OutFile).RemoveErrorChars();
					if (string.IsNullOrEmpty(name) || name == "detected")
					{
						name = Path.GetFileNameWithoutExtension(FileName);
					}

					if (name.Length > 60)
						name = name.Substring(0, 60);

					taskName = name + ext;
					size = Convert.ToInt64(_videoPassive.Size);
					try
					{
						// A bad address leaves Source empty without failing initialization.
						source = new Uri(_videoPassive.Url).ForceCanonical().Host;
					}
					catch { }
				}

				return new InitializeResult { Status = status, FileName = taskName, Size = size, Source = source, Exception = ex };
			}
			catch (Exception e)
			{
				this.AddToLogs($"Initialize: Failed, Exception={e}");
				status = DownloadStatus.Failed;
				return new InitializeResult()
				{
					Status = status,
					FileName = taskName,
					Size = size,
					Source = source,
					Exception = new AggregateException(e),
				};
			}
		}

		/// <summary>
		/// Runs Initialize and then, unless it faulted or was cancelled through _cts, prepares the
		/// paths and starts the library.
		/// </summary>
		protected override void InterStartNew()
		{
			if (_videoPassive == null)
			{
				return;
			}

			Initialize(_cts.Token)
				.ContinueWith(taskInitialize =>
				{
					if (this.Status != DownloadStatus.Failed)
					{
						this.Status = DownloadStatus.Downloading;
						string oldFileName = FileName;

						lock (VideoDownloader.ExistPaths)
						{
							// Paths are chosen only once; a restart with _specifyPath already set
							// reuses the earlier OutFile, TempPath and library target.
							if (_specifyPath == false)
							{
								OutFile = GetOutputFilePath();

								VideoDownloader.ExistPaths.TryAdd(OutFile, null);

								FileName = Path.GetFileName(OutFile) ?? FileName;
								// The order matters: OutFile is reserved first, FileName is taken
								// from it, then a unique temp folder under CacheDir is found, and
								// the library's file is placed inside it.
								TempPath = CacheDir.GetValidPath(FileName, VideoDownloader.ExistPaths.Keys.ToArray());
								// The library file is named after the FileName from before
								// GetOutputFilePath changed it, falling back to the new name when
								// that was empty.
								_videoPassive.OutFile = TempPath.GetValidPath(string.IsNullOrEmpty(oldFileName) ? FileName : oldFileName);
								VideoDownloader.ExistPaths.TryAdd(TempPath, null);

								_specifyPath = true;
							}
						}

						// The temp folder must exist before the library starts writing into it.
						Directory.CreateDirectory(TempPath);

						//如果初次检测出的视频类型为被动查找但系统仍在主动查找，则需要挂起主动查找
						if (VideoType == enumProtocolType.RTMP && Zenvitor.Utils.VideoGrabber.Utilities.DetectedRtmpService.Suspend(_videoPassive.RealUrl))
						{
							AddToLogs("Suspend connect hooker.");
						}

						this.AddToLogs($"Start: begin passive. {VideoType}: OutFile={OutFile}");

						log.Info("detecting uptodown filename : " + _videoPassive.OutFile);


						//开始进行下载
						LibDownload.StartDownload(_videoPassive);
					}
					else
					{
						log.Error("Init failed, will not start downloading.");
					}
				}, _cts.Token, TaskContinuationOptions.NotOnFaulted, TaskScheduler.Default);
		}

		/// <summary>
		/// Pauses the library in any active state. For M3U8 the status is not changed here but left
		/// to the library's Stopping report, which merges the segments. canRestart chooses between
		/// Stopped and UserCanceled. It then waits for any after-download task and ignores its
		/// errors.
		/// </summary>
		protected override void InterStop(bool canRestart)
		{
			if (Status == DownloadStatus.Initializing || Status == DownloadStatus.Initialized
				|| Status == DownloadStatus.Redirecting || Status == DownloadStatus.Downloading)
			{
				if (_videoPassive != null)
				{
					LibDownload.PauseDownload(_videoPassive);
					if (VideoType != enumProtocolType.M3U8)
					{
						Status = canRestart ? DownloadStatus.Stopped : DownloadStatus.UserCanceled;
					}
				}
			}
			else if (Status == DownloadStatus.Converting)
			{
				if (videoConverter != null)
					videoConverter.StopConvert();
				Status = DownloadStatus.Stopped;
			}
			_timerSpeed.Stop();

			if (_taskAfterDownload != null)
			{
				try
				{
					_taskAfterDownload.Wait();
				}
				catch { }
			}
		}

		/// <summary>
		/// Finishes a non-HLS download, or an HLS one with no segments. If audio output is set, it
		/// first checks the library file for audio and fails the task if the check fails.
		/// </summary>
		private void OnPassiveVideoDownloadDone()
		{
			bool containVideo = false, containAudio = false;
			if (OutputAsAudio)
			{
				if (VideoFileHelper.CheckFileContainVideoAudio(_videoPassive.OutFile, out containVideo, out containAudio) == false)
				{
					this.AddToLogs("Ending: Check file failed.");
					Status = DownloadStatus.Failed;
					return;
				}
				this.AddToLogs("Ending: File contain audio: " + containAudio);
			}

			// Conversion runs only when audio output is asked for and the check finds an audio
			// stream in the file. Everything else is moved as it is.
			if (OutputAsAudio == false || containAudio == false)
			{
				// 不用转换
				try
				{
					// Moves the library's file to the final OutFile, takes Size from the moved
					// file and removes the temp folder.
					var fileInfo = new FileInfo(_videoPassive.OutFile);
					fileInfo.MoveToOverwrite(OutFile);

					Size = fileInfo.Length;
					SetCompleteTimeAndDuration();
					Status = DownloadStatus.Done;
					DeleteTempPath();

					this.AddToLogs("Ending: All done.");
				}
				catch (Exception ex)
				{
					log.ErrorFormat("Error in done video passive, {0}, {1}.", ex.Message, _videoPassive.OutFile);
					this.AddToLogs("Ending: Failed in ending.");
					Status = DownloadStatus.Failed;
				}
			}
			else
			{
				// 要转换
				Status = DownloadStatus.Converting;
				// The download is first moved to a side file in the output folder; with FileTitle
				// clip and FileExt mp4 this is clip.tmp.mp4.
				var inputFile = Path.Combine(AppSettings.DownloadOutputDir, string.Format("{0}.tmp.{1}", FileTitle, FileExt));
				try
				{
					new FileInfo(_videoPassive.OutFile).MoveToOverwrite(inputFile);
					DeleteTempPath();

					// The audio format defaults to mp3, so "clip.mp4" becomes "clip.mp3"; any
					// other setting is lowercased.
					var audioFormat = string.IsNullOrEmpty(AppSettings.DownloadAudioFormat)
						? "mp3"
						: AppSettings.DownloadAudioFormat.ToLower();

					OutFile = Path.ChangeExtension(OutFile, audioFormat);
					FileName = Path.ChangeExtension(FileName, audioFormat);

					var finished = false;
					// A false return fails the task at once; otherwise the finished flag decides
					// the next step.
					if (!VideoFileHelper.ConvertVideoToAudio(
						inputFile,
						OutFile,
						ref videoConverter,
						out finished,
						this.OnConvertingFinished,
						this.OnConvertingError,
						this.OnConvertingProgress))
					{
						this.AddToLogs("Converting: failed");
						Status = DownloadStatus.Failed;
						return;
					}

					// finished means the converter did not need to run, so the task is done at
					// once.
					if (finished)
					{
						this.AddToLogs("Converting: finished, no coverting needed.");
						SetCompleteTimeAndDuration();
						Status = DownloadStatus.Done;
						return;
					}
					// The conversion has run; its callbacks have set the status.
					return;
				}
				catch (Exception ex)
				{
					// An exception falls through to the Failed status below.
					log.ErrorFormat("Error in convert video to audio, {0}, {1}.", inputFile, ex.Message);
					this.AddToLogs("Ending: Converting failed.");
				}

				Status = DownloadStatus.Failed;
			}
		}

		/// <summary>
		/// Disposes the library info after the base cleanup; errors while disposing are ignored.
		/// </summary>
		protected override void DisposeDownloadInfo()
		{
			base.DisposeDownloadInfo();
			try
			{
				_videoPassive.Dispose();
			}
			catch { }
		}

		/// <summary>
		/// On every tick, PassedTime is the saved earlier time plus the time since the last start;
		/// speed is recomputed only on the ticks where SequenceNumber has reached zero.
		/// </summary>
		protected override void OnTimerSpeedElapsed(object sender, ElapsedEventArgs e)
		{
			lock (_speedParameters.SyncRoot)
			{
				PassedTime = _passedTimeOld + (System.DateTimeOffset.Now - _timeStart);

				if (_videoPassive != null)
				{
					if (_speedParameters.SequenceNumber <= 0)
					{
						if (Size > 0 && PassedTime > TimeSpan.Zero)
						{
							// BILI and non-finite progress use the average over the whole run.
							if (VideoType == enumProtocolType.BILI)
							{
								Speed = Convert.ToInt64(Size * 1000 / PassedTime.TotalMilliseconds);
							}
							else if (double.IsNaN(Progress) || double.IsInfinity(Progress))
							{
								Speed = Convert.ToInt64(Size * 1000 / PassedTime.TotalMilliseconds);
							}
							else if (Progress > 0)
							{
								// Speed from progress since the last baseline: Size 100,000,000
								// with progress going from 0.2 at 10,000 ms to 0.3 at 12,000 ms
								// gives 0.1 × 100,000,000 × 1000 / 2000 = 5,000,000 bytes per
								// second. If the baseline time equals the current time, the
								// whole-run average is used to avoid dividing by about zero.
								Speed = _speedParameters.Milliseconds.ApproxEquals(PassedTime.TotalMilliseconds)
									? Convert.ToInt64(Progress.EnsureRange(0, 1) * Size * 1000 / PassedTime.TotalMilliseconds)
									: Convert.ToInt64((Progress - _speedParameters.Progress).EnsureRange(0, 1) * Size * 1000 / (PassedTime.TotalMilliseconds - _speedParameters.Milliseconds));
							}
							else
							{
								// Without progress, speed comes from the growth in Size since the
								// baseline; a shrinking size counts as zero.
								Speed = _speedParameters.Milliseconds.ApproxEquals(PassedTime.TotalMilliseconds)
									? Convert.ToInt64(Size * 1000 / PassedTime.TotalMilliseconds)
									: Convert.ToInt64((Size - _speedParameters.GetSize).EnsureRange(0, long.MaxValue) * 1000 / (PassedTime.TotalMilliseconds - _speedParameters.Milliseconds));
							}
						}
						else
							Speed = long.MinValue;
					}
				}
				else
				{
					if (_speedParameters.SequenceNumber <= 0) Speed = long.MinValue;
				}

				// The new baseline is stored after the speed is computed, so the next computation
				// measures from this tick.
				if (_speedParameters.SequenceNumber <= 0)
				{
					_speedParameters.SequenceNumber = _speedParameters.Frequency;
					_speedParameters.Milliseconds = PassedTime.TotalMilliseconds;
					_speedParameters.Progress = Progress;
					_speedParameters.GetSize = Size;
				}
				_speedParameters.SequenceNumber--;
			}
		}

		private void DeleteTempPath()
		{
			try
			{
				if (Directory.Exists(TempPath))
				{
					Directory.Delete(TempPath, true);
				}
			}
			catch (Exception ex)
			{
				this.log.ErrorFormat("Error in del temp path: {0}, {1}.", TempPath, ex.Message);
			}
		}

		private bool IsExceptedHost(string url)
		{
			Uri uri = new Uri(url).ForceCanonical();
			string uriHost = uri.Host;
			string[] exceptedHosts = new string[]
			{
				@"iqiyi.com",
			};
			if (exceptedHosts.Any(s => uriHost.Contains(s, StringComparison.OrdinalIgnoreCase)))
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// Writes the task as one element whose text is the final OutFile. Done is "-1" for failed,
		/// "1" for done and "0" otherwise. Numbers use the invariant culture and PassedTime uses
		/// the "c" format. Mode is always written as "-1", so a restored task gets Mode -1. Nothing
		/// is written when no library info exists.
		/// </summary>
		protected override XElement SaveToXml()
		{
			if (_videoPassive == null)
			{
				return null;
			}
			string finished = Status == DownloadStatus.Failed ? "-1" : (Status == DownloadStatus.Done ? "1" : "0");

			var element = new XElement(XmlElementName,
				this.OutFile ?? string.Empty,
				new XAttribute("Mode", "-1"),
				new XAttribute("Done", finished),
				new XAttribute("Specify", (_specifyPath ? "1" : "0")),
				new XAttribute("FileName", this.FileName ?? string.Empty),
				new XAttribute("Size", this.Size.ToString(CultureInfo.InvariantCulture)),
				new XAttribute("PassedTime", this.PassedTime.ToString("c", CultureInfo.InvariantCulture)),
				new XAttribute("Progress", this.Progress.ToString(CultureInfo.InvariantCulture)),
				new XAttribute("Speed", this.Speed.ToString(CultureInfo.InvariantCulture)),
				new XAttribute("Passive.Url", _videoPassive.RealUrl ?? string.Empty),
				new XAttribute("Passive.OutFile", _videoPassive.OutFile ?? string.Empty),
				new XAttribute("Passive.VideoType", _videoPassive.VideoType),
				new XAttribute("Passive.Size", _videoPassive.Size.ToString(CultureInfo.InvariantCulture)),
				new XAttribute("Passive.Request", _videoPassive.Request ?? string.Empty),
				new XAttribute("Passive.Response", _videoPassive.Response ?? string.Empty),
				new XAttribute("TempPath", this.TempPath ?? string.Empty),
				new XAttribute("OutputAsAudio", this.OutputAsAudio ? "1" : "0"),
				new XAttribute("Duration", this.Duration),
				new XAttribute("CreateTime", this.CreateTime.ToString()),
				new XAttribute("CompleteTime", this.CompleteTime.ToString()),
				new XAttribute("Source", this.Source ?? string.Empty));

			return element;
		}

		/// <summary>
		/// Restores a task written by SaveToXml. It returns null when Passive.Url is empty or
		/// anything throws, logging only when s_log is given. Passive.Url goes back into RealUrl.
		/// The constructor runs first and the initializer then overwrites its fields. Unparsable
		/// values fall back to the default type, 0, TimeSpan.Zero or DateTime.MinValue.
		/// </summary>
		public static VideoDownloaderPassive LoadFromXml(XElement xElement, ILog s_log)
		{
			var urlStr = xElement.Attribute("Passive.Url")?.Value;
			if (string.IsNullOrEmpty(urlStr))
			{
				return null;
			}

			try
			{
				enumProtocolType protocolType;
				var success = Enum.TryParse(xElement.Attribute("Passive.VideoType")?.Value, true, out protocolType);

				var info = new VideoDownloadInformation()
				{
					RealUrl = urlStr,
					OutFile = xElement.Attribute("Passive.OutFile")?.Value,
					VideoType = success ? protocolType : default(enumProtocolType),
					Size = Double.TryParse(xElement.Attribute("Passive.Size")?.Value ?? "0", NumberStyles.Any, CultureInfo.InvariantCulture, out var passiveSize) ? passiveSize : 0,
					Request = xElement.Attribute("Passive.Request")?.Value,
					Response = xElement.Attribute("Passive.Response")?.Value,
				};

				return new VideoDownloaderPassive(info)
				{
					Status = GetStatusFromXmlStr(xElement.Attribute("Done")?.Value),
					FileName = xElement.Attribute("FileName")?.Value,
					Size = Int64.TryParse(xElement.Attribute("Size")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out var size) ? size : 0,
					Progress = Double.TryParse(xElement.Attribute("Progress")?.Value ?? "0", NumberStyles.Any, CultureInfo.InvariantCulture, out var progress) ? progress : 0,
					Speed = Int64.TryParse(xElement.Attribute("Speed")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out var speed) ? speed : 0,
					PassedTime = TimeSpan.TryParse(xElement.Attribute("PassedTime")?.Value, CultureInfo.InvariantCulture, out var passedTime) ? passedTime : TimeSpan.Zero,
					OutFile = xElement.Value, // value 是原始路径
					TempPath = xElement.Attribute("TempPath")?.Value,
					_specifyPath = String.Equals("1", xElement.Attribute("Specify")?.Value),
					_lazyInitialized = true,
					OutputAsAudio = String.Equals("1", xElement.Attribute("OutputAsAudio")?.Value),
					Duration = Int64.TryParse(xElement.Attribute("Duration")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out var duration) ? duration : 0,
					CreateTime = DateTime.TryParse(xElement.Attribute("CreateTime")?.Value, out var createTime) ? createTime : DateTime.MinValue,
					CompleteTime = DateTime.TryParse(xElement.Attribute("CompleteTime")?.Value, out var completeTime) ? completeTime : DateTime.MinValue,
					Source = xElement.Attribute("Source")?.Value,
					Mode = Int32.TryParse(xElement.Attribute("Mode")?.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out var mode) ? mode : 0,
				};
			}
			catch (Exception ex)
			{
				if (s_log != null)
					s_log.Error("Error load from xml element: " + ex.Message);

				return null;
			}
		}

		/// <summary>
		/// Static, so RTMP resume checks from all passive downloaders share one lock.
		/// </summary>
		private static readonly object hookerMutex = new object();
	}
}
