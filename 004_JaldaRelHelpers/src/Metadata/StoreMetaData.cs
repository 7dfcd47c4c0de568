using System;
using System.Xml.Serialization;

namespace JaldaRel.Helpers.Metadata
{
    /// <summary>
    /// XML root "StoreMeta" with unqualified elements. Renaming an element breaks reading of
    /// existing files.
    /// </summary>
    [Serializable]
    [XmlType(AnonymousType = true)]
    [XmlRootAttribute(ElementName = "StoreMeta", Namespace = "", IsNullable = false)]
    public class StoreMetaData
    {
        /// <summary>
        /// A Guid is a value type, so a missing element reads back as Guid.Empty.
        /// </summary>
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

    /// <summary>
    /// Carries the old and new Guid when a store's metadata identity changes.
    /// </summary>
    public class MetaDataEventArgs : EventArgs
    {
        public Guid OldGuid { get; set; }
        public Guid NewGuid { get; set; }
    }
}
