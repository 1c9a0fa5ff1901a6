using System.Linq;
using System.IO;
using System.Windows.Forms;

namespace GEOWEPPInterface1
{
    /// <summary>
    /// Creates the project folder and fills it from a source folder.
    /// </summary>
    class SetProjectFolder
    {
        /// <summary>
        /// Method that creates a project folder to house all the generated files
        /// </summary>
        /// <param name="folderName"></param>
        /// <param name="wait"></param>
        /// <returns></returns>
        public static bool CreateFolder(string folderName, WaitForLoadWindow wait)
        {
            // Returns true only when the folder exists and is empty afterwards. It returns false
            // if the user keeps the existing folder or the delete fails.
            if (!Directory.Exists(folderName))
            {
                Directory.CreateDirectory(folderName);
                MessageBox.Show("new project folder created");
                return true;
            }
            else
            {
                System.Console.Out.WriteLine("entering else loop");
                DialogResult result = MessageBox.Show("Folder already exists.  Delete existing folder?", "folder exists..",
                    MessageBoxButtons.YesNo);
                if (result == DialogResult.Yes)
                {
                    //Delete existing Folder and Recreate Folder Anew
                    try
                    {
                        try
                        {
                            // Deletes the folder recursively before recreating it. A file in use
                            // makes Delete throw, and that is reported by the inner catch.
                            Directory.Delete(folderName, true);
                            Directory.CreateDirectory(folderName);
                            return true;
                        }
                        catch
                        {
                            MessageBox.Show("A file to be deleted is still in use.\nCheck to make sure no files in folder to be deleted are in use\n and try again.");
                            return false;

                        }
                    }
                    catch (System.Exception ex)
                    {
                        MessageBox.Show("Delete folder and recreate folder failed\n " + ex.Message);
                        return false;
                    }

                }
                else if (result == DialogResult.No)
                {
                    System.Console.Out.WriteLine("exiting routine");
                    // The wait window is disposed only when the user answers No. On every other
                    // path the caller still owns it.
                    wait.Dispose();
                    return false;
                }
                // A YesNo box gives no other result, but any other result also counts as failure.
                return false;
            }

        }

        /// <summary>
        /// Copies the files of the source folder to the project folder and writes the directory files
        /// </summary>
        /// <param name="sourceDir"></param>
        /// <param name="targetDir"></param>
        public static void SetProjFolder(string sourceDir, string targetDir)
        {
            // Only top-level files are copied, not subfolders. File.Copy throws if a file of the
            // same name already exists in targetDir.
            string[] files = Directory.GetFiles(sourceDir);

            foreach (string s in files)
            {
                // Use static Path methods to extract only the file name from the path.
                File.Copy(s, Path.Combine(targetDir, Path.GetFileName(s)));
            }
            DirectoryWriter.cmd2_writer(targetDir);
            DirectoryWriter.DirFileWriter(targetDir);
        }
    }
}
