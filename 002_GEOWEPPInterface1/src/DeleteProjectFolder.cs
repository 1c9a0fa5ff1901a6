namespace GEOWEPPInterface1
{
    /// <summary>
    /// The project folder that is offered for deletion when a new project takes its name.
    /// </summary>
    class DeleteProjectFolder
    {
        private string folderName;

        public DeleteProjectFolder(string folderName)
        {
            this.folderName = folderName;
        }
    }
}
