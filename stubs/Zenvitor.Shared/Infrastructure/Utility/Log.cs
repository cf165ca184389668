// Stand-in for the maker's Zenvitor.Infrastructure.Utility.Log: error and warning lines written
// through log4net.
using System;
using log4net;

namespace Zenvitor.Infrastructure.Utility
{
    public static class Log
    {
        private static readonly ILog log = LogManager.GetLogger("Zenvitor");

        public static void E(string message)
        {
            log.Error(message);
        }

        public static void E(Exception ex)
        {
            log.Error(ex);
        }

        public static void E(string format, params object[] args)
        {
            log.ErrorFormat(format, args);
        }

        public static void W(string message)
        {
            log.Warn(message);
        }
    }
}
