/*
 * Maps an XML root named SourceInfo to a source store's GUID, store ID and path, using the same
 * element names that OldStoreMetaData gives its source fields.
 */
using System;
using System.Xml.Serialization;

namespace JaldaRel.Helpers.Metadata
{
    [Serializable()]
    [XmlType(AnonymousType = true)]
    [XmlRoot(ElementName = "SourceInfo", Namespace = "", IsNullable = false)]
    public class SourceInfo
    {
        [XmlElement("SrcGuid", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public Guid SrcGUID { get; set; }

        /// <summary>
        /// A null SrcStoreID is left out of the XML, since IsNullable is false.
        /// </summary>
        [XmlElement("SrcStoreID", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string SrcStoreID { get; set; }

        [XmlElement("SrcPath", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string SrcPath { get; set; }
    }
}
