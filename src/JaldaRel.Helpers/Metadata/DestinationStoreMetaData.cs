/*
 * Maps a destination store record to and from an XML document with root element DestStoreMeta.
 * XmlSerializer turns each property into an unqualified child element, named by its XmlElement
 * attribute.
 */
using System;
using System.Xml.Serialization;

namespace JaldaRel.Helpers.Metadata
{
    [Serializable()]
    [XmlType(AnonymousType = true)]
    [XmlRoot(ElementName = "DestStoreMeta", Namespace = "", IsNullable = false)]
    public class DestinationStoreMetaData
    {
        /// <summary>
        /// The element name DestGuid is what the XML carries, so renaming the property leaves
        /// documents readable but changing this string does not.
        /// </summary>
        [XmlElement("DestGuid", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public Guid DestGUID { get; set; }

        [XmlElement("DestStoreID", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string DestStoreID { get; set; }

        [XmlElement("DestPath", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string DestPath { get; set; }

        /// <summary>
        /// Because IsNullable is false, a null ProfileName is left out of the output rather than
        /// written as a nil element.
        /// </summary>
        [XmlElement("ProfileName", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public string ProfileName { get; set; }
    }
}
