using System;
using System.IO;
using System.Windows.Forms;
using System.Diagnostics;




namespace GEOWEPPInterface1
{
    /// <summary>
    /// Writes the batch file that starts demanly.exe from the project folder, then runs it.
    /// </summary>
    class CreateNetwork
    {
        /// <summary>
        /// Writes commands to batch file for next operation in GeoWEPP model 
        /// </summary>
        /// <param name="batchFileName"></param>
        /// <param name="projectFolder"></param>
        public static void WriteBatchFile(string batchFileName, string projectFolder)
        {
         
            try
            {
                // The path is built by plain concatenation, so batchFileName must begin with a
                // path separator, for example "\run.bat".
                string path = projectFolder + batchFileName;
                // Any earlier batch file is removed so that only these commands run.
                if (System.IO.File.Exists(path))
                    System.IO.File.Delete(path);
                System.IO.File.Create(path).Close();
                System.IO.StreamWriter sw = new System.IO.StreamWriter(path);
                sw.WriteLine("@echo off");
                // Quoted, so that a project folder with a space in its path stays one name.
                sw.WriteLine("\"" + projectFolder + @"\demanly.exe" + "\"");
                sw.WriteLine("exit");
                sw.WriteLine("@cls");
                sw.Close();
                
            }
            catch (Exception r)
            {
                // A failure is only shown to the user. The caller is not told, and RunBatch still
                // runs afterwards.
                MessageBox.Show("Batch file created to run Demanly.exe failed.\n " + r.Message);
            }
            

        }


        /// <summary>
        /// Method to execute batch file w/  command to run Demanly.exe in background
        /// </summary>
        /// <param name="batchFileName"></param>
        /// <param name="projectFolder"></param>
        public static void RunBatch(string batchFileName,string projectFolder)
        {
            ProcessStartInfo procStartInfo = new ProcessStartInfo();
            // A batch file runs through the command interpreter, as Windows runs it.
            procStartInfo.FileName = "cmd.exe";
            procStartInfo.Arguments = "/c \"" + projectFolder + batchFileName + "\"";
            procStartInfo.UseShellExecute = false;
            Process proc = new Process();
            proc.StartInfo = procStartInfo;
            proc.Start();
            // Blocks the calling thread until the batch file and demanly.exe have finished.
            proc.WaitForExit();
            proc.Dispose();
        }
    }
}
