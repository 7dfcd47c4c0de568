/*
 * Keeps the XML record that ties a source PST store to its destination copy, and finds that copy
 * on disk. StoreMetaData is the serialized record. StoreMetaUtils reads and writes it in three
 * places: inside an Outlook store through FTOutlookStoreMetaUtils, in an NTFS alternate data
 * stream named SPB_Metadata, or in a sibling .metadata file. Two records form a pair when the
 * destination's SrcGUID equals the source's GUID; records that share one GUID are treated as a
 * copied store, and the source gets a new identity. FindDestinationStoreFile looks first for the
 * same file name under the destination root, then at the recorded destination path, then scans
 * .pst files recursively.
 */
using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using JaldaRel.FileSystem.NTFS;
using JaldaRel.Helpers.Metadata.FTOutlookStoreMetaUtils;
using Redemption;

namespace JaldaRel.Helpers.Metadata
{
    /// <summary>
    /// Each record describes one store. GUID, StoreID and StorePath are its own identity and
    /// location, the Src fields point back at its source and the Dest fields forward at its
    /// destination; an unused direction is cleared to Guid.Empty and empty strings. The reader
    /// matches on these element names, so renaming them stops existing records from deserializing.
    /// </summary>
    [Serializable]
    [XmlType(AnonymousType = true)]
    [XmlRootAttribute(ElementName = "StoreMeta", Namespace = "", IsNullable = false)]
    public class StoreMetaData
    {
        [XmlElement("Guid", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public Guid GUID { get; set; }

        [XmlElement("StoreID", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string StoreID { get; set; }

        [XmlElement("StorePath", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string StorePath { get; set; }

        [XmlElement("DestGuid", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public Guid DestGUID { get; set; }

        [XmlElement("SrcGuid", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public Guid SrcGUID { get; set; }

        [XmlElement("SrcStoreID", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string SrcStoreID { get; set; }

        [XmlElement("DestStoreID", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string DestStoreID { get; set; }

        [XmlElement("SrcPath", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string SrcPath { get; set; }

        [XmlElement("DestPath", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string DestPath { get; set; }
    }     

    public class MetaDataEventArgs : EventArgs
    {
        public Guid OldGuid { get; set; }
        public Guid NewGuid { get; set; }
    }

    /// <summary>
    /// Values are implicit: Store is 0, NTFSStream 1 and MetaFile 2. The file functions test
    /// NTFSStream and MetaFile, and the callers here pass both as NTFSStream | MetaFile (3).
    /// </summary>
    [Flags]
    public enum MetaDataLocation
    {
        Store,
        NTFSStream,
        MetaFile
    }
    
    [CLSCompliant(false)]
    public class StoreMetaUtils
    {
        private const string MetaName = "SPB_Metadata";

        /// <summary>
        /// The empty initial handler keeps the delegate non-null as subscribers come and go.
        /// </summary>
        public static event EventHandler<MetaDataEventArgs> GuidChanged = (sender, e) => { };


        #region Internal MetaFunctions

        /// <summary>
        /// Raises GuidChanged synchronously on the calling thread with a null sender.
        /// </summary>
        public static void InvokeGuidChanged(MetaDataEventArgs e)
        {
            if (GuidChanged != null)
            {
                GuidChanged(null, e);
            }
        }

        /// <summary>
        /// Returns null when the file is missing, unreadable or holds XML that does not
        /// deserialize.
        /// </summary>
        private static StoreMetaData ReadFromFile(string file)
        {
            StoreMetaData data = null;

            try
            {
                using (StreamReader reader = new StreamReader(file))
                {
                    XmlSerializer serializer = new XmlSerializer(typeof(StoreMetaData));
                    data = (StoreMetaData)serializer.Deserialize(reader);
                }
            }
            catch (ArgumentNullException)
            {
            }
            catch (IOException)
            {
            }
            catch (InvalidOperationException)
            {
            }

            return data;
        }
        
        /// <summary>
        /// Null or empty input skips the serializer and returns null, which is how a store or
        /// stream without metadata shows up. Malformed XML also yields null instead of throwing.
        /// </summary>
        private static StoreMetaData ReadFromString(string inputXML)
        {
            StoreMetaData data = null;

            try
            {
                if (!string.IsNullOrEmpty(inputXML))
                {
                    using (StringReader reader = new StringReader(inputXML))
                    {
                        XmlSerializer serializer = new XmlSerializer(typeof(StoreMetaData));
                        data = (StoreMetaData)serializer.Deserialize(reader);
                    }
                }
            }
            catch (ArgumentNullException)
            {
            }
            catch (XmlException)
            {
            }
            catch (InvalidOperationException)
            {
            }

            return data;
        }

        /// <summary>
        /// Writes without an XML declaration and with the empty namespace mapping, so the root is a
        /// bare StoreMeta element. Only ArgumentNullException is caught, so IO and access errors
        /// from creating the file reach the caller.
        /// </summary>
        private static void Save(string file, StoreMetaData data)
        {
            try
            {
                XmlWriterSettings settings = new XmlWriterSettings();
                settings.OmitXmlDeclaration = true;
                settings.Indent = true;
                settings.NewLineHandling = NewLineHandling.Entitize;

                using (XmlWriter writer = XmlWriter.Create(file, settings))
                {
                    XmlSerializer serializer = new XmlSerializer(typeof(StoreMetaData));
                    XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
                    ns.Add("", "");
                    serializer.Serialize(writer, data, ns);
                    writer.Flush();
                }
            }
            catch (ArgumentNullException)
            {
            }
        }

        /// <summary>
        /// Same format as Save but written into memory; this string is what goes into the NTFS
        /// stream and into the Outlook store.
        /// </summary>
        private static string SaveToString(StoreMetaData data)
        {
            StringBuilder sBuilder = new StringBuilder();
            try
            {
                XmlWriterSettings settings = new XmlWriterSettings();
                settings.OmitXmlDeclaration = true;
                settings.Indent = true;
                settings.NewLineHandling = NewLineHandling.Entitize;

                using (XmlWriter writer = XmlWriter.Create(sBuilder, settings))
                {
                    XmlSerializer serializer = new XmlSerializer(typeof(StoreMetaData));
                    XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
                    ns.Add("", "");
                    serializer.Serialize(writer, data, ns);
                    writer.Flush();
                }
            }
            catch (ArgumentNullException)
            {
            }

            return sBuilder.ToString();
        }

        #endregion

        #region Public MetaFunctions

        /// <summary>
        /// Requires four GUIDs to be set and the destination to point back at the source;
        /// srcMeta.DestGUID must be non-empty but is not compared with destMeta.GUID. Example:
        /// src.GUID=A, src.DestGUID=B, dest.GUID=B and dest.SrcGUID=A gives true, while
        /// dest.SrcGUID=C gives false. Null arguments throw.
        /// </summary>
        public static bool IsAPair(StoreMetaData srcMeta, StoreMetaData destMeta)
        {
            return (Guid.Empty != srcMeta.GUID) && 
                   (Guid.Empty != srcMeta.DestGUID) && 
                   (Guid.Empty != destMeta.GUID) && 
                   (Guid.Empty != destMeta.SrcGUID) && 
                   (srcMeta.GUID == destMeta.SrcGUID);
        }
 
        /// <summary>
        /// True when both records carry the same non-empty GUID, which is the case of a store file
        /// copied together with its metadata; ValidatePair turns that case into a pair.
        /// </summary>
        public static bool StoresEqual(StoreMetaData srcMeta, StoreMetaData destMeta)
        {
            return (Guid.Empty != srcMeta.GUID) && (Guid.Empty != destMeta.GUID) && (srcMeta.GUID == destMeta.GUID);
        }

        /// <summary>
        /// Gives both records fresh GUIDs and cross-links them, so IsAPair(srcMeta, destMeta) holds
        /// afterwards. destMeta.GUID must be assigned before srcMeta.DestGUID copies it. Each
        /// side's unused direction is cleared: the source has no source and the destination no
        /// destination. StoreID and StorePath of both records must already be set, since they are
        /// copied across.
        /// </summary>
        public static void GenerateEqualPair(ref StoreMetaData srcMeta, ref StoreMetaData destMeta)
        {
            srcMeta.GUID = Guid.NewGuid();
            srcMeta.DestStoreID = destMeta.StoreID;
            srcMeta.DestPath = destMeta.StorePath;
            srcMeta.SrcGUID = Guid.Empty;
            srcMeta.SrcStoreID = string.Empty;
            srcMeta.SrcPath = string.Empty;

            destMeta.GUID = Guid.NewGuid();
            srcMeta.DestGUID = destMeta.GUID;
            destMeta.SrcGUID = srcMeta.GUID;
            destMeta.SrcStoreID = srcMeta.StoreID;
            destMeta.SrcPath = srcMeta.StorePath;
            destMeta.DestGUID = Guid.Empty;
            destMeta.DestStoreID = string.Empty;
            destMeta.DestPath = string.Empty;
        }

        /// <summary>
        /// Generates a new SourceMeta and links the DestinationMeta to it
        /// </summary>
        /// <param name="srcMeta">Source StoreMetaData</param>
        /// <param name="destMeta">Destination StoreMetaData</param>
        public static void RegenerateSourceMeta(ref StoreMetaData srcMeta, ref StoreMetaData destMeta)
        {
            // destMeta keeps its GUID and only the source changes identity. Example: both GUIDs
            // are A; afterwards src.GUID is a new B, src.DestGUID=A and dest.SrcGUID=B, so IsAPair
            // returns true. srcMeta.DestStoreID is left as it was.
            srcMeta.GUID = Guid.NewGuid();
            srcMeta.DestGUID = destMeta.GUID;
            srcMeta.DestPath = destMeta.StorePath;
            srcMeta.SrcGUID = Guid.Empty;
            srcMeta.SrcStoreID = string.Empty;
            srcMeta.SrcPath = string.Empty;

            destMeta.SrcGUID = srcMeta.GUID;
            destMeta.DestGUID = Guid.Empty;
            destMeta.DestStoreID = string.Empty;
            destMeta.DestPath = string.Empty;
        }

        /// <summary>
        /// Generates a new Destination StoreMetaData
        /// </summary>
        public static StoreMetaData GenerateDestMetaData(ref StoreMetaData srcMeta)
        {
            // srcMeta.GUID must already be non-empty, since it becomes destMeta.SrcGUID and
            // IsAPair rejects an empty one; the source GUID itself is not changed here. The
            // returned record has no StoreID or StorePath; SetStoreIDAndPath fills those on both
            // sides.
            StoreMetaData destMeta = new StoreMetaData();

            srcMeta.SrcGUID = Guid.Empty;
            srcMeta.SrcStoreID = string.Empty;
            srcMeta.SrcPath = string.Empty;

            destMeta.GUID = Guid.NewGuid();
            destMeta.SrcGUID = srcMeta.GUID;
            destMeta.DestGUID = Guid.Empty;
            destMeta.DestStoreID = string.Empty;
            destMeta.DestPath = string.Empty;

            srcMeta.DestGUID = destMeta.GUID;
         
            return destMeta;
        }

        public static void SetStoreIDAndPath(ref StoreMetaData srcMeta, ref StoreMetaData destMeta, 
            string srcStoreID, string srcStorePath, string destStoreID,  string destStorePath)
        {
            // Sets each side's own ID and path, then mirrors them into the other side's Src or
            // Dest fields so the cross-references follow the new locations. GUIDs are untouched.
            srcMeta.StoreID = srcStoreID;
            srcMeta.StorePath = srcStorePath;

            destMeta.StoreID = destStoreID;
            destMeta.StorePath = destStorePath;

            srcMeta.DestStoreID = destMeta.StoreID;
            srcMeta.DestPath = destMeta.StorePath;

            destMeta.SrcStoreID = srcMeta.StoreID;
            destMeta.SrcPath = srcMeta.StorePath;
        }

        /// <summary>
        /// Searches for a matching pst file, e.g. srcGUID
        /// </summary>
        /// <param name="srcMetaData">Source StoreMetaData</param>
        /// <param name="rightRootPath">Right RootPath</param>
        /// <param name="srcStorePath">Source StorePath</param> 
        /// <returns>The matching destination StoreMetaData if one was found, otherwise null</returns>
        public static StoreMetaData FindDestinationStoreFile(ref StoreMetaData srcMetaData, string rightRootPath, string srcStorePath, bool searchRootOnly = false)
        {
            // Can rewrite srcMetaData. When a candidate passes ValidatePair because both share a
            // GUID, the source gets a new GUID and the candidate is relinked, though neither
            // record is saved here. The stages stop at the first candidate that validates, so a
            // same-named file wins over the recorded path and over the scan.
            StoreMetaData destMeta = null;

            // Firstly, find the best matching path: filename
            string sameNamePath = Path.Combine(rightRootPath, Path.GetFileName(srcStorePath));
           
            // Stage one looks for a file with the source's file name directly under rightRootPath:
            // source D:\a\mail.pst with root E:\backup gives E:\backup\mail.pst.
            if (File.Exists(sameNamePath))
            {
                destMeta = GetMetaDataForFile(sameNamePath, MetaDataLocation.NTFSStream | MetaDataLocation.MetaFile);
                if (null != destMeta)
                {
                    if (ValidatePair(ref srcMetaData, ref destMeta))
                    {
                        return destMeta;
                    }
                }
            }

            // Stage two uses the recorded DestPath, but only if that file exists and contains
            // rightRootPath anywhere as a case-insensitive substring. File.Exists returns false
            // for a null or empty path, so an unset DestPath skips this stage.
            if (File.Exists(srcMetaData.DestPath) && srcMetaData.DestPath.IndexOf(rightRootPath, StringComparison.InvariantCultureIgnoreCase) >= 0)
            {
                destMeta = GetMetaDataForFile(srcMetaData.DestPath, MetaDataLocation.NTFSStream | MetaDataLocation.MetaFile);
                if (null != destMeta)
                {
                    if (ValidatePair(ref srcMetaData, ref destMeta))
                    {
                        // With searchRootOnly, the recorded file must sit directly in
                        // rightRootPath. The directories are compared as lowercased strings with
                        // no path normalisation.
                        if (searchRootOnly && !string.IsNullOrEmpty(srcMetaData.DestPath))
                        {
                            var destPathDir = Path.GetDirectoryName(srcMetaData.DestPath);
                            if (destPathDir != null && destPathDir.ToLower().Equals(rightRootPath.ToLower()))
                            {
                                return destMeta;
                            }
                        }
                        else
                        {
                            return destMeta;
                        }
                    }
                }
            }

            List<string>foundPSTFiles = FindPSTFiles(rightRootPath, searchRootOnly);

            // Secondly, search for sources already having paths for this file
            var tmpSrcMeta = srcMetaData;
            // Stage three scans files and accepts a pair or a shared GUID. A lambda cannot capture
            // a ref parameter, so the predicate uses a local copy of the reference. That copy
            // points at the same object, so changes made by ValidatePair below still show through
            // srcMetaData.
            destMeta = GetMetaDataInFiles(foundPSTFiles, (m) =>
                    StoreMetaUtils.IsAPair(tmpSrcMeta, m) || StoreMetaUtils.StoresEqual(tmpSrcMeta, m)
                );

            if (null != destMeta)
            {
                if (ValidatePair(ref srcMetaData, ref destMeta))
                {
                    return destMeta;
                }
            }

            return null;
        }

        /// <summary>
        /// Matches on the destination's SrcGUID and SrcPath, compared case-insensitively, instead
        /// of validating a pair, so nothing is regenerated. There is no recorded-path stage. Only a
        /// record found by the scan has its StorePath replaced with the found path.
        /// </summary>
        public static StoreMetaData FindDestinationStoreFile(Guid srcGuid, string rightRootPath, string srcStorePath, bool searchRootOnly = false)
        {
            StoreMetaData destMeta = null;

            // Firstly, find the best matching path: filename
            string sameNamePath = Path.Combine(rightRootPath, Path.GetFileName(srcStorePath));

            if (File.Exists(sameNamePath))
            {
                destMeta = GetMetaDataForFile(sameNamePath, MetaDataLocation.NTFSStream | MetaDataLocation.MetaFile);

                if (null != destMeta)
                {
                    if (destMeta.SrcGUID.Equals(srcGuid) && destMeta.SrcPath.ToLower().Equals(srcStorePath.ToLower()))
                    {
                        return destMeta;
                    }
                    
                }
            }


            destMeta = GetMetaDataInFiles(FindPSTFiles(rightRootPath, searchRootOnly), (m) => (m.SrcGUID.Equals(srcGuid) && m.SrcPath.ToLower().Equals(srcStorePath.ToLower())));

            if (null != destMeta)
            {
                return destMeta;
            }
            
            return null;
        }

        /// <summary>
        /// Ensures, that both StoreMetaDatas are valid pairs
        /// </summary>
        public static bool ValidatePair(ref StoreMetaData srcMetaData, ref StoreMetaData destMetaData)
        {
            // An existing pair returns true untouched. A shared GUID is turned into a pair by
            // RegenerateSourceMeta, which changes both records. Anything else, including unrelated
            // GUIDs, returns false.
            if (!StoreMetaUtils.IsAPair(srcMetaData, destMetaData))
            {
                // Are these stores the equal ones?
                if (StoreMetaUtils.StoresEqual(srcMetaData, destMetaData))
                {
                    StoreMetaUtils.RegenerateSourceMeta(ref srcMetaData, ref destMetaData);
                    return true;
                }
            }
            else
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns null when the store holds no metadata text or the text does not deserialize.
        /// </summary>
        public static StoreMetaData GetMetaDataForStore(RDOStore rdoStore)
        {
            return ReadFromString(FTOutlookStoreMetaUtils.FTOutlookStoreMetaUtils.GetRDOHiddenMeta(rdoStore));
        }

        public static StoreMetaData GetMetaDataForFile(string file, MetaDataLocation metaLocation)
        {
            // NTFS Stream
            StoreMetaData data = null;
            // The NTFS stream is read first. A missing stream leaves metaString empty,
            // ReadFromString returns null and the method falls through to the sidecar file; any
            // exception from the stream is swallowed and leads to the same fall-through.
            if (HasFlag(metaLocation, MetaDataLocation.NTFSStream))
            {
                try
                {
                    FTFileSystemInfo ftFS = new FTFileSystemInfo(file);
                    string metaString = string.Empty;
                    if (ftFS.AlternateDataStreamExists(MetaName))
                    {
                        using (FileStream alternateDS = ftFS.GetAlternateDataStream(MetaName).OpenRead())
                        {
                            using (StreamReader sReader = new StreamReader(alternateDS))
                            {
                                metaString = sReader.ReadToEnd();
                            }
                        }
                    }

                    data = ReadFromString(metaString);
                    if (null != data)
                    {
                        return data;
                    }
                }
                catch (Exception)
                {
                }
            }

            // .metadata file
            if (HasFlag(metaLocation, MetaDataLocation.MetaFile))
            {            
                // The sidecar has the same name with its extension replaced, in the same
                // directory: C:\data\mail.pst gives C:\data\mail.metadata. Both the file and the
                // sidecar must exist; otherwise data stays null.
                string metaFile = Path.GetFileNameWithoutExtension(file) + ".metadata";
                metaFile = Path.Combine(Path.GetDirectoryName(file), metaFile);

                if (File.Exists(file) && File.Exists(metaFile))
                {
                    data = ReadFromFile(metaFile);
                }
            }

            return data;
        }

        public static void SetMetaDataForStore(RDOStore rdoStore, StoreMetaData metaData)
        {
            FTOutlookStoreMetaUtils.FTOutlookStoreMetaUtils.CreateRDOHiddenMeta(rdoStore, SaveToString(metaData));
        }

        public static void SetMetaDataForFile(string file, StoreMetaData metaData, MetaDataLocation metaLocation)
        {
            // NTFS Stream
            if (HasFlag(metaLocation, MetaDataLocation.NTFSStream))
            {
                // Stream write failures are swallowed, and the sidecar write below still runs when
                // it is requested.
                try
                {
                    FTFileSystemInfo ftFS = new FTFileSystemInfo(file);

                    // Create truncates, so a shorter record leaves nothing of the old one behind.
                    using (FileStream alternateDS = ftFS.GetAlternateDataStream(MetaName).Create())
                    {
                        using (StreamWriter sWriter = new StreamWriter(alternateDS))
                        {
                            sWriter.Write(SaveToString(metaData));
                            sWriter.Flush();
                        }
                    }
                }
                catch (Exception)
                {
                }
            }

            // .metadata file
            if (HasFlag(metaLocation, MetaDataLocation.MetaFile))
            {
                string metaFile = Path.GetFileNameWithoutExtension(file) + ".metadata";
                metaFile = Path.Combine(Path.GetDirectoryName(file), metaFile);

                // Save catches only ArgumentNullException, so a failed sidecar write throws to the
                // caller, unlike the stream write above.
                Save(metaFile, metaData);
            }
        }

        /// <summary>
        /// Return the first item that matches the conditions defined by the specified predicate
        /// </summary>
        /// <param name="files">List Of files in which will be searched</param>
        public static StoreMetaData GetMetaDataInFiles(List<string> files, Predicate<StoreMetaData> match)
        {
            // Files are read in list order and the first record that loads and matches wins. Its
            // StorePath is overwritten with the path where it was found, so a moved or renamed
            // file reports its current location instead of the stored one.
            if (match == null)
            {
                throw new ArgumentNullException("match");
            }

            foreach (string filePath in files)
            {
                StoreMetaData m = GetMetaDataForFile(filePath, MetaDataLocation.NTFSStream | MetaDataLocation.MetaFile);

                if (null != m && match(m))
                {
                    m.StorePath = filePath;
                    return m;
                }
            }

            return null;
        }

        #endregion

        #region PST / METADATA - Discovery / Serialization

        /// <summary>
        /// Lists *.pst files under rootPath: the root's own files come first, then each
        /// subdirectory depth-first. Directory.GetFiles with a three-letter extension pattern also
        /// matches longer extensions that begin with .pst.
        /// </summary>
        public static List<string> FindPSTFiles(string rootPath, bool searchRootOnly = false)
        {
            List<string> foundFiles = new List<string>();

            GetFiles(ref foundFiles, rootPath, searchRootOnly);

            return foundFiles;
        }

        private static void GetFiles(ref List<string> foundFiles, string rootPath, bool searchRootOnly = false)
        {
            string[] patterns = { "*.pst" };

            try
            {
                // If one directory's files cannot be listed, that is ignored and its
                // subdirectories are still visited. A failure to list subdirectories stops only
                // that branch.
                try
                {
                    // Now find all the paths
                    foreach (string pattern in patterns)
                    {
                        foreach (string filePath in Directory.GetFiles(rootPath, pattern))
                        {
                            foundFiles.Add(filePath);
                        }
                    }
                }
                catch (Exception)
                {
                }

                if (!searchRootOnly)
                {
                    foreach (string dirPath in Directory.GetDirectories(rootPath))
                    {
                        try
                        {
                            GetFiles(ref foundFiles, dirPath, false);
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        #endregion

        #region Utils

        /// <summary>
        /// Bitwise flag test that returns false for a null variable. value must be a single defined
        /// member of variable's enum type, or ArgumentException is thrown. Example: metaLocation =
        /// NTFSStream | MetaFile = 3; value MetaFile = 2 gives 3 &amp; 2 == 2, which is true, and
        /// value NTFSStream = 1 gives 3 &amp; 1 == 1, also true.
        /// </summary>
        private static bool HasFlag(Enum variable, Enum value)
        {
            // Check if the object is null...
            if (variable == null)
            {
                return false;
            }

            // Check if the value is null...
            if (value == null)
            {
                throw new ArgumentNullException("value");
            }

            // Check if the types match...
            if (!Enum.IsDefined(variable.GetType(), value))
            {
                throw new ArgumentException(string.Format("Enumeration type mismatch.  The flag is of type '{0}', was expecting '{1}'.", value.GetType(), variable.GetType()));
            }

            ulong num = Convert.ToUInt64(value);
            return ((Convert.ToUInt64(variable) & num) == num);
        }

        #endregion


        /// <summary>
        /// Same as the RDOStore overload, but the store is located by its file path.
        /// </summary>
        public static StoreMetaData GetMetaDataForStore(string srcStorePath)
        {
            return ReadFromString(FTOutlookStoreMetaUtils.FTOutlookStoreMetaUtils.GetRDOHiddenMeta(srcStorePath));
        }
    }
}
