/*
 * XML-serializable holder that pairs a report tree's name with its tree XML under an id attribute.
 */
using System.Xml.Serialization;

namespace Evdavia.NET.ReportTreeInterfaces
{
    public class ReportTreeCustomXMLPartContainer
    {
        internal static string BASE_ID = "f9093bd0-9379-4cf4-be01-8e8e1b6c1663";

        string _ID = null;
        [XmlAttribute("id")]
        public string ID
        {
            get
            {
                // An empty ID is filled from the fixed prefix, a pipe and Name, and then kept even
                // if Name changes later.
                if (string.IsNullOrEmpty(_ID))
                {
                    _ID = BASE_ID + "|" + Name;
                }
                return _ID;
            }
            set
            {
                _ID = value;
            }
        }

        [XmlAttribute("name")]
        public string Name { get; set; }

        [XmlAttribute("treexml")]
        public string TreeXML { get; set; }
    }
}
