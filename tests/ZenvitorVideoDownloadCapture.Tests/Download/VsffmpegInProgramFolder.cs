using System;
using System.IO;
using System.Windows.Forms;

namespace Zenvitor.Tests.Download
{
    /// <summary>
    /// The program runs vsffmpeg.exe from its own folder, which for the program in this process is
    /// the test host's: the helper is put there while this lives, and taken away after if it was
    /// not there before.
    /// </summary>
    public sealed class VsffmpegInProgramFolder : IDisposable
    {
        private readonly string helper = Path.Combine(Application.StartupPath, "vsffmpeg.exe");
        private readonly bool added;

        public VsffmpegInProgramFolder()
        {
            if (!File.Exists(helper))
            {
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "vsffmpeg.exe"), helper);
                added = true;
            }
        }

        public void Dispose()
        {
            if (added)
                File.Delete(helper);
        }
    }
}
