/*
 * Holds a named, XML-serialized set of per-storage folder filters, looked up, updated and checked
 * by StorageID.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Xml.Serialization;

namespace JaldaRel.Helpers
{
    [Serializable]
    [DebuggerStepThrough]
    [XmlType(AnonymousType = true)]
    public class ProfileFilters
    {
        [XmlAttribute("Name")]
        public string Name { get; set; }
        /// <summary>
        /// Entries are written as repeated IgnoredFolders elements with no wrapper element.
        /// </summary>
        [XmlElement("IgnoredFolders", Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public System.Collections.Generic.List<StoreFilters> StoreFilters { get; set; }

        //
        // Конструктор
        //
        public ProfileFilters() { this.StoreFilters = new List<StoreFilters>(); }

        public StoreFilters this[string key] 
        { 
            // The first match wins, and the result is null when no StorageID matches.
            get { return this.StoreFilters.Find(f => f.StorageID == key); }
            set 
            {
                // Copies only Folders onto the existing entry, so that StorageID must already be
                // present.
                this.StoreFilters.Find(f => f.StorageID == key).Folders = value.Folders;
            }
        }

        //
        // Проверяет, существует ли фильтр с заданным ID хранилища
        //
        public bool Contains(string StoreID)
        {
            return this.StoreFilters.Find(f => f.StorageID == StoreID) != null;
        }
    }
}
