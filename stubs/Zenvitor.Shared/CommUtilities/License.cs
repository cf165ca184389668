// Stand-in for the maker's Zenvitor.CommUtilities.License (licence store and check).
// The check stays in force and no key is made here:
// - Verify(email, code) asks the ILicenseCompare the program handed over in
//   CommInfo.AppInfo.LicenseCompare; only a registration it accepts is stored.
// - Verify(code, bool) is the licence-server check: there is no server, so it always refuses.
// - IsRegistered reads the stored registration and asks the comparer again.
// - The trial start is stored on first use; GetTrialDaysLeft counts from it.
using System;
using System.IO;
using Newtonsoft.Json;

namespace Zenvitor.CommUtilities
{
    public static class License
    {
        public interface ILicenseCompare
        {
            bool Compare(string email, string code);
        }

        private class Registration
        {
            public string Email { get; set; }
            public string Code { get; set; }
        }

        private class TrialInfo
        {
            public DateTime FirstUse { get; set; }
        }

        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(License));
        private static Registration stored;
        private static bool storedRead;

        /// <summary>
        /// Where the registration is kept: the program folder for AddInPath (the only location
        /// the program asks for).
        /// </summary>
        private static string LicenseFile
        {
            get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "license.json"); }
        }

        private static string TrialFile
        {
            get { return Path.Combine(CommPaths.DataDir, "trial.json"); }
        }

        private static ILicenseCompare Comparer
        {
            get { return CommInfo.AppInfo == null ? null : CommInfo.AppInfo.LicenseCompare; }
        }

        public static bool IsRegistered
        {
            get
            {
                var reg = ReadStored();
                var cmp = Comparer;
                return reg != null && cmp != null && cmp.Compare(reg.Email, reg.Code);
            }
        }

        public static string RegisteredEmail
        {
            get { return IsRegistered ? ReadStored().Email : ""; }
        }

        /// <summary>
        /// Licence-code check against the maker's licence server, which is not reachable here:
        /// always refused.
        /// </summary>
        public static bool Verify(string licenseCode, bool silent)
        {
            log.Info("Licence-code check refused: no licence server.");
            return false;
        }

        public static bool Verify(string email, string code)
        {
            var cmp = Comparer;
            if (cmp == null || string.IsNullOrEmpty(email) || string.IsNullOrEmpty(code) || !cmp.Compare(email, code))
                return false;
            var reg = new Registration { Email = email, Code = code };
            try
            {
                File.WriteAllText(LicenseFile, JsonConvert.SerializeObject(reg));
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Could not store the licence: {0}", ex.Message);
            }
            stored = reg;
            storedRead = true;
            return true;
        }

        public static int GetTrialDaysLeft(int maxTrialDays)
        {
            TrialInfo trial = null;
            try
            {
                if (File.Exists(TrialFile))
                    trial = JsonConvert.DeserializeObject<TrialInfo>(File.ReadAllText(TrialFile));
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Could not read the trial record: {0}", ex.Message);
            }
            if (trial == null)
            {
                trial = new TrialInfo { FirstUse = DateTime.UtcNow };
                try
                {
                    Directory.CreateDirectory(CommPaths.DataDir);
                    File.WriteAllText(TrialFile, JsonConvert.SerializeObject(trial));
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Could not store the trial record: {0}", ex.Message);
                }
            }
            var used = (int)Math.Floor((DateTime.UtcNow - trial.FirstUse).TotalDays);
            return Math.Max(0, maxTrialDays - Math.Max(0, used));
        }

        private static Registration ReadStored()
        {
            if (!storedRead)
            {
                storedRead = true;
                try
                {
                    if (File.Exists(LicenseFile))
                        stored = JsonConvert.DeserializeObject<Registration>(File.ReadAllText(LicenseFile));
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Could not read the licence: {0}", ex.Message);
                }
            }
            return stored;
        }
    }
}
