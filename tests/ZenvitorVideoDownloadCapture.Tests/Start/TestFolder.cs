using System;
using System.IO;
using System.Reflection;

namespace Zenvitor.Tests.Start
{
    /// <summary>
    /// The tests run in the test host's own application domain (xunit.runner.json), because Mono
    /// at times crashes unloading a domain that ran the program (SIGABRT making a
    /// ThreadAbortException). The program and its stand-ins read their files (Lang, licence,
    /// .config) from the domain's base folder, so before any test runs that is set to this
    /// folder, with the .config file a test domain would have.
    /// </summary>
    internal static class TestFolder
    {
        [System.Runtime.CompilerServices.ModuleInitializer]
        internal static void Init()
        {
            var dir = Path.GetDirectoryName(typeof(TestFolder).Assembly.Location);
            var setup = (AppDomainSetup)typeof(AppDomain).GetProperty("SetupInformationNoCopy", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(AppDomain.CurrentDomain);
            setup.ApplicationBase = dir;
            setup.ConfigurationFile = Path.Combine(dir, "testhost.net48.exe.config");
        }
    }
}

namespace System.Runtime.CompilerServices
{
    [AttributeUsage(AttributeTargets.Method)]
    internal sealed class ModuleInitializerAttribute : Attribute
    {
    }
}
