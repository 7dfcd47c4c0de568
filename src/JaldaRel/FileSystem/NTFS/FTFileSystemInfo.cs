using System.IO;

namespace JaldaRel.FileSystem.NTFS
{
    /// <summary>
    /// A file and its named streams. The stream "name" of a file is the path "file:name", which
    /// NTFS serves as an alternate data stream and other file systems as a file of that name.
    /// </summary>
    public class FTFileSystemInfo
    {
        private readonly string path;

        public FTFileSystemInfo(string path)
        {
            this.path = path;
        }

        public bool AlternateDataStreamExists(string name)
        {
            return File.Exists(path + ":" + name);
        }

        public FileInfo GetAlternateDataStream(string name)
        {
            return new FileInfo(path + ":" + name);
        }
    }
}
