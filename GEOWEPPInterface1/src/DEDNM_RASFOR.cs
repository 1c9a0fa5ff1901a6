using System.Diagnostics;
using System.IO;

namespace GEOWEPPInterface1
{
    /// <summary>
    /// Runs TOPAZ's DEDNM (answers from one.inp) and RASFOR in the project folder and leaves the
    /// channel network as NETFUL.asc, as the task manager's network.bat does.
    /// </summary>
    class DEDNM_RASFOR
    {
        public static void runThis(string project, string dem)
        {
            Run(project, "dednm.exe", Path.Combine(project, "one.inp"));
            Run(project, "rasfor.exe", null);
            File.Copy(Path.Combine(project, "NETFUL.ARC"), Path.Combine(project, "NETFUL.asc"), true);
        }

        private static void Run(string project, string program, string input)
        {
            ProcessStartInfo startInfo = new ProcessStartInfo(Path.Combine(project, program));
            startInfo.WorkingDirectory = project;
            startInfo.UseShellExecute = false;
            startInfo.RedirectStandardInput = input != null;
            Process process = Process.Start(startInfo);
            if (input != null)
            {
                process.StandardInput.Write(File.ReadAllText(input));
                process.StandardInput.Close();
            }
            process.WaitForExit();
        }
    }
}
