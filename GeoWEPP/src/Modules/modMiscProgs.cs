using System;
using System.Diagnostics;
using ESRI.ArcGIS.ConversionTools;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using System.Windows.Forms;
using System.IO;

namespace GeoWEPP.Modules
{
    /// <summary>
    /// Helpers for the external programs and the working files they share. Most methods report
    /// errors in a message box instead of throwing.
    /// </summary>
    class modMiscProgs
    {   
        /// <summary>
        /// This function converts an ASCII file to Raster
        /// </summary>
        /// <param name="input_asc" >The full path of the input ascii file.</param>
        /// <param name="output_raster">The output raster.</param>
        /// <param name="datatype" >The output data type of the resulting raster: FLOAT or INTEGER.</param>
        public void ASCII_To_Raster(string input_asc, string output_raster, string datatype)
        {
            try
            {
                // The ASCII grid is converted by running the Conversion toolbox tool through a new
                // geoprocessor each time.
                ASCIIToRaster Input = new ASCIIToRaster();
                Input.in_ascii_file = input_asc;
                Input.out_raster = output_raster;
                Input.data_type = datatype;
                Geoprocessor gp = new Geoprocessor();
                gp.Execute(Input, null);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error in converting ASCII file to Raster: \n" + ex.Message, "ESRI AddIn Error");
            }
        }


        /// <summary>
        /// This function runs Fortran generated .exe program for watershed delineation, HillSlope change, HillSlope info and Stream summarization
        /// </summary>
        /// <param name="task_txt" >The string[] array that contains working directory and input for the Fortran program.</param>  
        public void RunGWTaskManager(string[] task_txt)
        {
            // GWTaskManager.exe reads its whole job from task.txt in the working directory, so
            // only one task can be pending at a time.
            string TaskFile = WorkingDirectory.WorkingDir + "\\task.txt";

            // The file is created and then written in this order so that no stale task.txt is left
            // from an earlier run.
            CreateFile(TaskFile);
            
            FileWriter(TaskFile, task_txt);

            // This blocks until the task manager exits, so the task file is still there for the
            // whole run.
            StartProcess(WorkingDirectory.WorkingDir, "GWTaskManager.exe", null);

            // Deleting the file afterwards keeps a later run from reusing the same task.
            DeleteFile(TaskFile);
        }


        /// <summary>
        /// A universal procedure to start an .exe program
        /// </summary>
        /// <param name="exe_dir" >the folder that stores .exe file </param>
        /// <param name="exe_FileName" >the .exe file name </param>
        /// <param name="exe_argument" >the input arguments for the .exe file</param>
        public void StartProcess(string exe_dir, string exe_FileName, string exe_argument)
        {
            try
            {
                // The program is named by its full path in exe_dir, which is also its working
                // directory: Mono does not look for a relative name in the working directory.
                ProcessStartInfo startInfo = new ProcessStartInfo();
                startInfo.WorkingDirectory = exe_dir;
                startInfo.FileName = Path.Combine(exe_dir, exe_FileName);
                startInfo.Arguments = exe_argument;
                Process processTemp = Process.Start(startInfo);
                // This waits on the UI thread, so ArcMap does not respond until the program
                // closes.
                processTemp.WaitForExit();
                processTemp.Dispose();
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show("Error when start using the .exe " + exe_FileName + "\n" + ex.Message, "ESRI AddIn Error");
            }
        }


        /// <summary>
        /// Create a document on a path
        /// </summary>
        /// <param name="FileString"> A string point to the path of created file </param>
        public void CreateFile(string FileString)
        {
            try
            {
                if (File.Exists(FileString))
                    File.Delete(FileString);

                // File.Create returns an open stream; closing it at once leaves an empty file that
                // later writers can open.
                File.Create(FileString).Close();
            }
            catch (Exception ex)
            {
                MessageBox.Show("Fail to Create File: \n" + ex.Message, "ESRI AddIn Error");
            }
        }


        /// <summary>
        /// Delete a document on a path
        /// </summary>
        /// <param name="FileString"> A string point to the path of the deleted file </param>
        public void DeleteFile(string FileString)
        {
            try
            {
                if (File.Exists(FileString))
                    File.Delete(FileString);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Fail to Delete File: \n" + ex.Message, "ESRI AddIn Error");
            }
        }


        /// <summary>
        /// Write a txt file
        /// </summary>
        /// <param name="FileString"> A string point to the path of writed file </param>
        /// <param name="content"> a string array that stores the lines to write </param>
        public void FileWriter(string FileString, string[] content)
        {
            try
            {
                // The writer is closed only when no exception occurs; if a write fails, the file
                // handle stays open until the writer is finalised.
                StreamWriter SW = new StreamWriter(FileString);
                for (int j = 0; j < content.Length; j++)
                    SW.WriteLine(content[j]);
                SW.Close();
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error in Writing File: \n" + ex.Message, "ESRI AddIn Error");
            }
        }


        /// <summary>
        /// Create a folder
        /// </summary>
        /// <param name="FolderPath"> A string point to the path of created folder </param>
        public void CreateFolder(string FolderPath)
        {
            // There is no try block here, so errors from CreateDirectory reach the caller.
            if (!Directory.Exists(FolderPath))
                Directory.CreateDirectory(FolderPath);

        }
    }
}
