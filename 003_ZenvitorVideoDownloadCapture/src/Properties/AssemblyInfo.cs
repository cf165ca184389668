using System.Runtime.CompilerServices;

// log4net reads log4net.config beside the program; its log folder is ${VDCAppDataPath}/log.
[assembly: log4net.Config.XmlConfigurator(ConfigFile = "log4net.config", Watch = false)]
[assembly: InternalsVisibleTo("ZenvitorVideoDownloadCapture.Tests")]
