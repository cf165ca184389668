/*
 * Stand-in for the maker's screen-recorder engine settings (Zenvitor.Utils.ScreenRecorder.RecorderConfig).
 * The settings live in RecorderConfig.ini (key=value lines) in the engine's own app-data folder
 * (Zenvitor/ScreenRecorder under the user's application data).
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

namespace Zenvitor.Utils.ScreenRecorder
{
    public static class RecorderConfig
    {
        /// <summary>Folder the finished recordings are written to.</summary>
        public static string OutputFolder { get; set; } = DefaultOutputFolder;

        /// <summary>Frames per second captured from the display.</summary>
        public static int FrameRate { get; set; } = 15;

        /// <summary>The ffmpeg program that records and joins (Debian's ffmpeg by default).</summary>
        public static string FFmpegPath { get; set; } = "ffmpeg";

        public static string ConfigFile
        {
            get { return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Zenvitor", "ScreenRecorder", "RecorderConfig.ini"); }
        }

        private static string DefaultOutputFolder
        {
            get
            {
                var videos = Environment.GetFolderPath(Environment.SpecialFolder.MyVideos);
                if (string.IsNullOrEmpty(videos))
                {
                    videos = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                }
                return Path.Combine(videos, "Recordings");
            }
        }

        public static void LoadConfig()
        {
            var file = ConfigFile;
            if (!File.Exists(file))
            {
                return;
            }

            var values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var line in File.ReadAllLines(file))
            {
                var eq = line.IndexOf('=');
                if (eq > 0)
                {
                    values[line.Substring(0, eq).Trim()] = line.Substring(eq + 1).Trim();
                }
            }

            string value;
            int frameRate;
            if (values.TryGetValue("OutputFolder", out value) && value.Length > 0)
            {
                OutputFolder = value;
            }
            if (values.TryGetValue("FrameRate", out value) && int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out frameRate) && frameRate > 0)
            {
                FrameRate = frameRate;
            }
            if (values.TryGetValue("FFmpegPath", out value) && value.Length > 0)
            {
                FFmpegPath = value;
            }
        }

        public static void SaveConfig()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(ConfigFile));
            File.WriteAllLines(ConfigFile, new[]
            {
                "OutputFolder=" + OutputFolder,
                "FrameRate=" + FrameRate.ToString(CultureInfo.InvariantCulture),
                "FFmpegPath=" + FFmpegPath
            });
        }
    }
}
