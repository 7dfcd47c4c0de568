/*
 * Maps an XML root named StoreMeta to one object that holds a store's own GUID, ID and path
 * alongside both source and destination identities and paths. Its Src and Dest element names match
 * those used by SourceInfo and DestinationStoreMetaData, though it has no ProfileName.
 */
using System;
using System.Xml.Serialization;

namespace JaldaRel.Helpers.Metadata
{
    [Serializable()]
    [XmlType(AnonymousType = true)]
    [XmlRoot(ElementName = "StoreMeta", Namespace = "", IsNullable = false)]
    public class OldStoreMetaData
    {
        /// <summary>
        /// XmlSerializer reads and writes the element name Guid; the property name GUID plays no
        /// part in the XML.
        /// </summary>
        [XmlElement("Guid", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public Guid GUID { get; set; }

        [XmlElement("StoreID", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string StoreID { get; set; }

        [XmlElement("StorePath", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string StorePath { get; set; }

        /// <summary>
        /// Guid is a value type, so IsNullable has no effect here and the element is always
        /// written.
        /// </summary>
        [XmlElement("DestGuid", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public Guid DestGUID { get; set; }

        [XmlElement("SrcGuid", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public Guid SrcGUID { get; set; }

        /// <summary>
        /// A null string here is omitted rather than written with xsi:nil, because IsNullable is
        /// false.
        /// </summary>
        [XmlElement("SrcStoreID", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string SrcStoreID { get; set; }

        [XmlElement("DestStoreID", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string DestStoreID { get; set; }

        [XmlElement("SrcPath", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string SrcPath { get; set; }

        [XmlElement("DestPath", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string DestPath { get; set; }
    }
}
