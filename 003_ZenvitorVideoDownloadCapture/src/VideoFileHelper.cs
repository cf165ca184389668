/*
 * Probes, joins, merges and converts media files through the FFmpeg wrapper, and through an
 * external vsffmpeg.exe for direct stream-copy merges. Long join lists are split into batches of
 * 40 that go into temporary files, and the batch results are then joined recursively. Audio
 * extraction either moves an audio-only input into place or prepares a VideoConvert whose events
 * drive three callbacks. Failures are logged through log4net and returned as false.
 */
using Zenvitor.Infrastructure.Extension;
using Zenvitor.Media.FFMpeg;
using log4net;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.ExceptionServices;
using System.Security;
using System.Windows.Forms;

namespace Zenvitor.VideoDownloadCapture
{
    public static class VideoFileHelper
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(VideoFileHelper));

        /// <summary>
        /// Probes the file with CheckInputMedia, where a stream index of -1 means that kind of
        /// stream is absent. Returns false, with both flags false, when the file is missing or the
        /// probe fails.
        /// </summary>
        public static bool CheckFileContainVideoAudio(string filePath, out bool containVideo, out bool containAudio)
        {
            containVideo = containAudio = false;
            if (!File.Exists(filePath))
            {
                return false;
            }
            ConvertTask task = new ConvertTask()
            {
                in_file = filePath,
                out_file = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
            };
            if (CommonClass.CheckInputMedia(task, true) < 0)
            {
                log.WarnFormat("Failed to check input media: {0}.", filePath);
                return false;
            }

            containVideo = task.video_stream >= 0;
            containAudio = task.audio_stream >= 0;
            return true;
        }

        public delegate void ConcatVideosProgressCallback(double progress);

        [HandleProcessCorruptedStateExceptions]
        public static bool ConcatVideos(string outFile, string[] fileList, string folder = "", ConcatVideosProgressCallback progressCallback = null)
        {
            string dir = null;
            try
            {
                // At most 40 files go to ContactFiles in one call, and longer lists are joined in
                // batches.
                if (fileList.Length <= 40)
                {
                    return CommonClass.ContactFiles(outFile, fileList.ToList()) >= 0;
                }
                else
                {
                    //进度回调
                    //一共n个文件，每次处理40个文件，n/40向上取整次，最后再整合
                    string firstFile = fileList.FirstOrDefault();
                    if (!string.IsNullOrWhiteSpace(firstFile))
                    {
                        // Batch files go into a new folder under the parent of the first input's
                        // folder. When that parent cannot be found, the folder is made in the
                        // system temp folder instead.
                        string parentDir = new FileInfo(firstFile).Directory?.Parent?.FullName;

                        if (!string.IsNullOrWhiteSpace(parentDir))
                        {
                            dir = System.IO.Path.Combine(parentDir, Guid.NewGuid().ToString("N"));
                        }
                    }
                    if (string.IsNullOrWhiteSpace(dir))
                    {
                        dir = System.IO.Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
                    }

                    try
                    {
                        Directory.CreateDirectory(dir);
                    }
                    catch { }


                    // There is one progress part per batch plus two. For 100 files that is 100/40
                    // + 2 = 4 parts. The three batches (40, 40 and 20 files) each add 0.25, so
                    // progress reaches 0.75 before the last join, which reports none.
                    int progressParts = fileList.Length / 40 + 2;
                    double progress = 0;


                    string outExt = Path.GetExtension(outFile);

                    // Aggregate folds the batches, in order, into the list of files for the next
                    // pass, so the output keeps the order of fileList.
                    string[] tempFiles = fileList.GroupEvery(40).Aggregate(new List<string>(), (list, files) =>
                    {
                        //合成单个文件
                        string groupFile = dir.GetValidPath(Guid.NewGuid().ToString("N"), outExt);
                        // A missing file or a group that fails to join fails the whole join.
                        var filesToContact = files.ToList();
                        // A last group of one file needs no join (ContactFiles takes two or more).
                        if (filesToContact.Count == 1)
                        {
                            // The single leftover input is used as it is. It lives outside the
                            // temporary folder, so the cleanup in finally does not delete it.
                            list.Add(filesToContact[0]);
                            return list;
                        }
                        int joinResult = CommonClass.ContactFiles(groupFile, filesToContact);
                        if (joinResult >= 0)
                        {
                            list.Add(groupFile);

                            //回调通知总体进度变化
                            progress += 1.0 / progressParts;
                            progressCallback?.Invoke(progress);
                        }
                        else
                        {
                            throw new IOException($"Failed to join a group into {groupFile}.");
                        }
                        return list;
                    }).ToArray();

                    // The batch results are joined by a recursive call. Up to 1600 inputs give at
                    // most 40 batch files and one direct join, while larger lists are batched
                    // again. The temporary folder is deleted in finally only after this call
                    // returns, so the batch files exist for the whole last join.
                    return ConcatVideos(outFile, tempFiles, folder);
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in concat videos: {0}, {1}", ex.ToString(), string.IsNullOrEmpty(outFile) ? "" : outFile);
            }
            finally
            {
                try
                {
                    // dir stays null for lists of 40 files or fewer, and Directory.Exists(null) is
                    // false, so nothing is deleted.
                    if (Directory.Exists(dir))
                    {
                        Directory.Delete(dir, true);
                    }
                }
                catch { }
            }
            return false;
        }
        [HandleProcessCorruptedStateExceptions]
        public static bool ConcatVideoAndAudio(ConvertTask convertTask, VideoProgressEventHandler progressEventHandler = null)
        {
            try
            {
                VideoConvert videoConverter = null;
                if (progressEventHandler == null)
                    progressEventHandler = (data, args) => { };

                if (DirectMergeVideoAndAudio(convertTask.in_file, convertTask.external_audioinfo.audio_path, convertTask.out_file))
                {
                    return true;
                }
                else if (CommonClass.ContactVideoAndAudio(convertTask, progressEventHandler, 
                    ref videoConverter, false) >= 0)
                {
                    return true;
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in concat video and audio: {0}, {1}", ex.ToString(),
                    convertTask != null && !string.IsNullOrEmpty(convertTask.out_file) ? convertTask.out_file : "");
            }
            return false;
        }

        /// <summary>
        /// 抽取音频
        /// </summary>
        /// <param name="videoFile"></param>
        /// <param name="audioFile"></param>
        /// <param name="videoConverter"></param>
        /// <param name="finished">针对那种输入输出的视频是统一格式的(有些视频源直接输出格式就是mp3)，只需要复制文件的情况，\
        /// 返回true后，需要调用者判断这个参数的值，如果为true则说明直接复制的输出文件，本方法将不设置videoconverter的其他信息（回调处理/cancel token)</param>
        /// <returns></returns>
        public static bool ConvertVideoToAudio(string videoFile, string audioFile, ref VideoConvert videoConverter, 
            out bool finished, 
            Action<string> onConvertingFinished,
            Action onConvertingError,
            Action<double> onConvertingProgress)
        {
            finished = false;
            if (!File.Exists(videoFile) || string.IsNullOrEmpty(audioFile))
            {
                return false;
            }

            FileDirectoryHelper.CreateDirForFilePath(audioFile);

            ConvertTask task = new ConvertTask()
            {
                in_file = videoFile,
                out_file = audioFile
            };
            if (CommonClass.CheckInputMedia(task, true) < 0)
            {
                log.ErrorFormat("CheckInputMedia failed: {0}.", videoFile);
                return false;
            }

            string ext = Path.GetExtension(audioFile).ToLower();
            // The shortcut applies only to a single audio stream at index 0, with no video or
            // subtitles, whose codec name equals the extension. For example, "song.mp3" gives ext
            // ".mp3", so in_acname must be "mp3". The input is moved, not copied, so it no longer
            // exists afterwards.
            if (task.audio_stream == 0 && task.video_stream == -1 && task.subtitle_stream == -1 && task.in_acname == ext.Trim('.'))
            {
                try
                {
                    new FileInfo(videoFile).MoveToOverwrite(audioFile);
                    finished = true;
                    return true;
                }
                catch (Exception ex)
                {
                    // A failed move is logged, and the method goes on to a normal conversion.
                    log.ErrorFormat("Error trying move to overwrite audio file, {0}, {1}, {2}.", videoFile, audioFile, ex.Message);
                }
            }

            task.video_stream = -1;
            task.out_fname = ext;
            //需要根据情况设置out_acname，以防输出视频没有声音
            if (task.out_fname == "mp3" || task.out_fname == ".mp3")
            {
                task.out_acname = "mp3";
                task.out_channel_layout = "stereo";
                task.out_abitrate = 192000;
                task.out_samplerate = 44100;
            }
            else if (task.out_fname == "aac" || task.out_fname == ".aac")
            {
                task.out_acname = "libvo_aacenc ";
                task.out_channel_layout = "stereo";
                task.out_abitrate = 192000;
                task.out_samplerate = 44100;
            }
            videoConverter = new VideoConvert();
            videoConverter.ResourceCleanupRegister(task);
            //转换音频没有progress信息，使用elapsedTime的变化间隔来计算进度
            long lastElapsedTime = 0;
            videoConverter.VideoConvertProgressEvent += delegate (Progress_EventData data, EventArgs e)
            {
                switch (data.taskstate)
                {
                    case Media.FFMpeg.Taskstate.Finish:
                        onConvertingFinished?.Invoke(videoFile);
                        break;
                    case Media.FFMpeg.Taskstate.Error:
                        onConvertingError?.Invoke();
                        break;
                    case Media.FFMpeg.Taskstate.Converting:
                        //variable data.progress is commonly always 0, it does not work.
                        if (lastElapsedTime == 0 || data.elapsed_time - lastElapsedTime >= 500)
                        {
                            lastElapsedTime = data.elapsed_time;
                            onConvertingProgress?.Invoke(data.currentTime / data.duration);
                        }
                        break;
                }
            };
            videoConverter.VideoConvertInit(task);
            return true;
        }

        /// <summary>
        /// 直接合并视频和音频（仅限mp4。flv使用流覆盖方式本身已经很快，mkv无法合并）
        /// </summary>
        /// <param name="videoFile"></param>
        /// <param name="audioFile"></param>
        /// <param name="outFile"></param>
        /// <returns></returns>
        public static bool DirectMergeVideoAndAudio(string videoFile, string audioFile, string outFile)
        {
            if (!File.Exists(videoFile) || !File.Exists(audioFile))
            {
                return false;
            }
            try
            {
                if (File.Exists(outFile))
                {
                    // An old outFile is removed first so that the size check below sees only this
                    // run's output. If it cannot be removed, the merge is not attempted.
                    File.Delete(outFile);
                    if (File.Exists(outFile))
                    {
                        log.ErrorFormat("Error in direct merge video and audio, file exists: {0}", outFile);
                        return false;
                    }
                }
                var arg = $"-i \"{videoFile}\" -i \"{audioFile}\" -c copy \"{outFile}\"";
                var shellfilepath = Path.Combine(Application.StartupPath, "vsffmpeg.exe");
                ProcessStartInfo info = new ProcessStartInfo()
                {
                    FileName = shellfilepath,
                    Arguments = arg,
                    CreateNoWindow = true,
                    WindowStyle = ProcessWindowStyle.Hidden
                };

                using (Process pro = Process.Start(info))
                {
                    pro.WaitForExit();
                }

                if (File.Exists(outFile) && new FileInfo(outFile).Length > 0)
                {
                    return true;
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error in direct merge video and audio: {0}, {1}, {2}", ex.ToString(), videoFile, audioFile);
                return false;
            }
            return false;
        }
    }
}
