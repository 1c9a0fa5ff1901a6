/*
 * Reports whether a folder holds exactly 32 files, counting only files directly inside it and not
 * those in subfolders.
 */
using System.IO;

namespace GEOWEPPInterface1
{
    class CheckRequiredFilesFolder
    {
        public static bool CheckFileCount(string folderName)
        {
            int FileCount = Directory.GetFiles(folderName).Length;
            if (FileCount == 32)
            {
                return true;
            }
            else
            {
                return false;
            }
        }
    }
}
