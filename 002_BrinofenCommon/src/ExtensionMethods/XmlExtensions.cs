using System;
using System.IO;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;

namespace Brinofen.Common.ExtensionMethods
{
    public static class XmlExtensions
    {
        /// <summary>
        /// Notes:
        /// 1. This method expects to load an 'entire' XML document, as in Start &lt;Document&gt;End &lt;Document&gt;
        /// </summary>
        public static XmlDocument ToXmlDocument(this XDocument xDocument)
        {
            var xmlDocument = new XmlDocument();
            using (var xmlReader = xDocument.CreateReader())
            {
                xmlDocument.Load(xmlReader);
            }
            return xmlDocument;
        }

        /// <summary>
        /// Assumes a complete XML file or structure for the Xml Document
        /// i.e &lt;xml&gt;&lt;/xml&gt;
        ///  or
        /// &lt;xml /&gt;
        /// </summary>
        public static XDocument ToXDocument(this XmlDocument xmlDocument)
        {
            using (XmlNodeReader xmlNodeReader = new XmlNodeReader(xmlDocument))
            {
                // MoveToContent skips the XML declaration, leading comments and processing
                // instructions, so they are absent from the returned XDocument.
                xmlNodeReader.MoveToContent();

                return XDocument.Load(xmlNodeReader);
            }
        }

        /// <summary>
        /// schema is a URI or path loaded into the set, and a null target namespace takes the one
        /// declared in the schema. The document is re-read from OuterXml. With no validation
        /// handler the first schema error is thrown, so message holds only that one. Malformed XML
        /// throws XmlException, which is not caught here.
        /// </summary>
        public static bool ValidateAgainstXsd(this XmlDocument xmlDocument, string schema, out string message)
        {
            // Take our XmlDocument and validate it against the XSD.
            XmlSchemaSet schemas = new XmlSchemaSet();
            schemas.Add(null, schema);

            XmlReaderSettings settings = new XmlReaderSettings { ValidationType = ValidationType.Schema, Schemas = schemas };

            using (XmlReader xmlReader = XmlReader.Create(new StringReader(xmlDocument.OuterXml), settings))
            {
                try
                {
                    while (xmlReader.Read()) { }
                    message = String.Empty;
                    return true;
                }
                catch (XmlSchemaException ex)
                {
                    message = ex.Message;
                    return false;
                }
            }
        }

        /// <summary>
        /// Appends an attribute to an XmlNode
        /// </summary>
        /// <param name="node">The node that will receive the attribute</param>
        /// <param name="doc">The XmlDocument to generate the attribute from</param>
        /// <param name="attributeName">The name of the attribute</param>
        /// <param name="attributeValue">The value of the attribute</param>
        public static void CreateAttribute(this XmlNode node, XmlDocument doc, string attributeName, string attributeValue)
        {
            // A null or empty name leaves the node untouched.
            if (String.IsNullOrEmpty(attributeName))
            {
                return;
            }

            // doc must be the node's owner document or Append throws; an existing attribute of the
            // same name is replaced.
            var newAttribute = doc.CreateAttribute(attributeName);
            newAttribute.Value = attributeValue;
            node.Attributes.Append(newAttribute);
        }
    }
}
