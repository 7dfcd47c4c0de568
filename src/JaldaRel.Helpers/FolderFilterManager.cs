/*
 * Keeps per-store lists of folders to ignore, persisted as FoldersFilter.config under a root path.
 * FolderFilterManager loads the file through XmlSerializer on first access to Filters, falling
 * back to an empty Filters when the file is missing or unreadable, and callers edit that object in
 * memory until Save writes it back. Filters maps to the Filters root, each StoreFilters to an
 * IgnoredFolders element keyed by its StorageID attribute, and each Folder to a Folder element
 * whose text is the folder value and whose Root attribute marks a root entry.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;
using JaldaRel.Log;

namespace JaldaRel.Helpers
{
    public class FolderFilterManager
    {
        private string RootPath { get; set; }

        public FolderFilterManager(string rootPath)
        {
            RootPath = rootPath;
        }

        private Filters _filters;
        public Filters Filters
        {
            get
            {
                // Read runs on first access, or again after Filters has been set to null;
                // otherwise the cached object is returned.
                return _filters ?? (_filters = Read());
            }
            set { _filters = value; }
        }

        /// <summary>
        /// This match ignores case through ToLower, unlike the Filters indexer and Contains, which
        /// compare exactly; StorageID must not be null.
        /// </summary>
        public bool IsFilterOn(string StorageID)
        {

            return
                    Filters.StoreFilters.Find(f => f.StorageID.ToLower().Equals(StorageID.ToLower())) != null;
        }

        private string GetConfigPath()
        {
            return Path.Combine(RootPath, "FoldersFilter.config");
        }

        private Filters Read()
        {
            string fileName = GetConfigPath();
            // A missing file is not an error: an empty Filters is returned, and the file is
            // created only by Save.
            if (!File.Exists(fileName))
            {
                return new Filters();
            }
            Filters result;
            try
            {
                using (StreamReader sr = new StreamReader(fileName))
                {
                    XmlSerializer serializer = new XmlSerializer(typeof(Filters));
                    result = (Filters)serializer.Deserialize(sr);
                }
            }
            catch (Exception)
            {
                // A malformed file is treated like a missing one, so the next Save overwrites it
                // with the in-memory state.
                return new Filters();
            }
            return result;

        }
        public void Refresh()
        {
            // Discards any unsaved in-memory edits.
            Filters = Read();
        }

        public void Save(Filters filters)
        {
            try
            {
                if (filters == null)
                {
                    return;
                }

                if (!Directory.Exists(RootPath))
                {
                    Directory.CreateDirectory(RootPath);

                }
                string fileName = GetConfigPath();
                // The output has no XML declaration, is indented, and entitizes newlines inside
                // values so they survive a round trip.
                XmlWriterSettings ws = new XmlWriterSettings()
                {
                    OmitXmlDeclaration = true,
                    Indent = true,
                   
                    NewLineHandling = NewLineHandling.Entitize
                };
                using (XmlWriter writer = XmlWriter.Create(fileName, ws))
                {
                    var serializer = new XmlSerializer(typeof(Filters));
                    var ns = new XmlSerializerNamespaces();
                    // Mapping an empty prefix to the empty namespace stops the serializer from
                    // adding the xsi and xsd namespace declarations.
                    ns.Add("", "");
                    serializer.Serialize(writer, filters, ns);
                    writer.Flush();
                }
            }
            catch (Exception ex)
            {
                // Save failures are logged rather than thrown, so callers cannot tell whether the
                // file was written.
                FTLog.Error("Failed to save the folder filters.", ex);
            }

        }

        public void Save()
        {
            Save(Filters);
        }

        public void DeleteFilter(string StorageID)
        {

            // Removes only the first case-insensitive match.
            if (IsFilterOn(StorageID))
                Filters.StoreFilters.Remove(
                     Filters.StoreFilters.Find(f => f.StorageID.ToLower().Equals(StorageID.ToLower())));
        }

        public void DeleteFilter(StoreFilters filters)
        {
            Filters.StoreFilters.Remove(
                    filters);
        }
    }

    [Serializable]
    [System.Diagnostics.DebuggerStepThroughAttribute]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType = true)]
    [System.Xml.Serialization.XmlRootAttribute(
        ElementName = "Filters", Namespace = "", IsNullable = false)]
    public class Filters
    {

        public Filters()
        {
            StoreFilters = new List<StoreFilters>();
        }
        public StoreFilters this[string key]
        {
            get
            {
                // Exact, case-sensitive match; returns null when no entry has that StorageID.
                return StoreFilters.Find(f => f.StorageID == key);
            }
            set
            {
                // The setter copies only the Folders list into the existing entry with that
                // StorageID, which must already exist; the entry's StorageID is kept.
                StoreFilters.Find(f => f.StorageID == key).Folders = value.Folders;
            }
        }

        public bool Contains(string StoreID)
        {
            return StoreFilters.Find(f => f.StorageID == StoreID) != null;
        }

        [XmlElement("IgnoredFolders", Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public List<StoreFilters> StoreFilters { get; set; }
    }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public class StoreFilters
    {

        public StoreFilters()
        {
            Folders = new List<Folder>();

        }
        public bool Contains(string value)
        {
            return Folders.Find(f => f.value != null && f.value == value) != null;
        }

        public bool ContainsRoot()
        {
            return Folders.Find(f => f.Root == true) != null;
        }

        /// <summary>
        /// Appends without checking for an equal value, so duplicates are possible, and Contains
        /// and Remove act on the first match.
        /// </summary>
        public void Add(string value, bool root = false)
        {
            Folders.Add(new Folder(value, root));
        }

        public void Remove(string value)
        {
            var folder = Folders.Find(f => f.value != null && f.value == value);
            if (folder != null)
            {
                Folders.Remove(folder);
            }

        }

        public void RemoveRoot()
        {
            // Removes just the first root entry when several exist.
            var folder = Folders.Find(f => f.Root == true);
            if (folder != null)
            {
                Folders.Remove(folder);
            }
        }

        [XmlElement("Folder", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = true)]
        public List<Folder> Folders
        {
            get;
            set;
        }

        [XmlAttribute("StorageID")]
        public string StorageID
        {
            get;
            set;
        }
    }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public class Folder
    {

        public Folder()
        {
        }

        public Folder(string value, bool root = false)
        {
            this.value = value;
            Root = root;
        }

        [XmlAttribute("Root")]
        public bool Root
        {
            get;
            set;
        }


        /// <summary>
        /// XmlSerializer calls this by naming convention: Add("Inbox") serializes as
        /// &lt;Folder&gt;Inbox&lt;/Folder&gt;, while Add("Top", true) gives &lt;Folder
        /// Root="true"&gt;Top&lt;/Folder&gt;, and an absent Root reads back as false.
        /// </summary>
        public bool ShouldSerializeRoot()
        {
            return Root == true;
        }

        [XmlText()]
        public string value
        {
            get;
            set;
        }

        /// <summary>
        /// Lets a Folder be used wherever a string is expected, yielding its text value.
        /// </summary>
        public static implicit operator string(Folder f)
        {
            return f.value;
        }

    }
}
