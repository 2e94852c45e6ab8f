// Stand-in for Excel (Office core): a workbook's custom XML parts, kept in memory and saved with the .xlsx.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;

namespace Microsoft.Office.Core
{
    public class CustomXMLParts : IEnumerable
    {
        /// <summary>
        /// Starts empty, while Office's collection also lists the document's built-in parts, such
        /// as its core properties.
        /// </summary>
        internal readonly List<CustomXMLPart> Parts = new List<CustomXMLPart>();

        public int Count => Parts.Count;

        /// <summary>1-based, as in Office.</summary>
        public CustomXMLPart this[object Index] => Parts[Convert.ToInt32(Index) - 1];

        /// <summary>
        /// SchemaCollection is ignored: nothing is validated against schemas, unlike Office.
        /// </summary>
        public CustomXMLPart Add(string XML = "", object SchemaCollection = null) =>
            Keep(XML, "{" + Guid.NewGuid().ToString().ToUpper() + "}");

        /// <summary>A part read from a file keeps its id.</summary>
        internal CustomXMLPart Keep(string xml, string id)
        {
            var part = new CustomXMLPart(this, xml, id);
            Parts.Add(part);
            return part;
        }

        public IEnumerator GetEnumerator() => Parts.GetEnumerator();
    }

    public class CustomXMLPart
    {
        private readonly CustomXMLParts owner;
        private readonly XmlDocument doc = new XmlDocument();

        public CustomXMLPart(CustomXMLParts owner, string xml, string id)
        {
            this.owner = owner;
            Id = id;
            if (!string.IsNullOrEmpty(xml)) doc.LoadXml(xml);
        }

        public string Id { get; }
        public string XML => doc.OuterXml;
        public string NamespaceURI => doc.DocumentElement?.NamespaceURI ?? "";
        public CustomXMLNode DocumentElement => doc.DocumentElement == null ? null : new CustomXMLNode(doc.DocumentElement);
        public void Delete() => owner.Parts.Remove(this);
    }

    /// <summary>An element or attribute of a custom XML part.</summary>
    public class CustomXMLNode
    {
        private readonly XmlNode node;

        internal CustomXMLNode(XmlNode node) { this.node = node; }

        public string BaseName => node.LocalName;
        public string Text => node.InnerText;
        public CustomXMLNodes Attributes => new CustomXMLNodes(node.Attributes);
    }

    public class CustomXMLNodes : IEnumerable
    {
        private readonly List<CustomXMLNode> nodes = new List<CustomXMLNode>();

        internal CustomXMLNodes(IEnumerable xmlNodes)
        {
            if (xmlNodes != null) foreach (XmlNode n in xmlNodes) nodes.Add(new CustomXMLNode(n));
        }

        public int Count => nodes.Count;

        /// <summary>1-based, as in Office.</summary>
        public CustomXMLNode this[object Index] => nodes[Convert.ToInt32(Index) - 1];

        public IEnumerator GetEnumerator() => nodes.GetEnumerator();
    }
}
