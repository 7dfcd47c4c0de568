using System;
using System.IO;
using JaldaRel.Log;

namespace JaldaRel.FileSystem
{
    public static class PSTStoreFile
    {
        /// <summary>
        /// Copies a store file whole to a new file, making its folder. False, with the error
        /// logged, when the copy fails or the destination already exists.
        /// </summary>
        public static bool PSTStoreCopy(string sourcePath, string destinationPath)
        {
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(destinationPath)));
                File.Copy(sourcePath, destinationPath, false);
                return true;
            }
            catch (Exception ex)
            {
                FTLog.Error(ex);
                return false;
            }
        }
    }
}
