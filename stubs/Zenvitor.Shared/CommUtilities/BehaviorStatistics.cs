// Stand-in for the maker's Zenvitor.CommUtilities.BehaviorStatistics (usage statistics, which the
// maker's library sends home). Here SaveStatistics keeps a local record only: the number of
// sessions and the total time the program ran, in the comm module's data folder.
using System;
using System.Diagnostics;
using System.IO;
using Newtonsoft.Json;

namespace Zenvitor.CommUtilities
{
    public static class BehaviorStatistics
    {
        private class Record
        {
            public int Sessions { get; set; }
            public double TotalMinutes { get; set; }
            public DateTime LastExit { get; set; }
        }

        public static void SaveStatistics()
        {
            var file = Path.Combine(CommPaths.DataDir, "statistics.json");
            var record = File.Exists(file) ? JsonConvert.DeserializeObject<Record>(File.ReadAllText(file)) ?? new Record() : new Record();
            record.Sessions++;
            record.TotalMinutes += (DateTime.Now - Process.GetCurrentProcess().StartTime).TotalMinutes;
            record.LastExit = DateTime.Now;
            Directory.CreateDirectory(CommPaths.DataDir);
            File.WriteAllText(file, JsonConvert.SerializeObject(record, Formatting.Indented));
        }
    }
}
