/*
 * Describes hints for one named table as XML that XmlSerializer maps to and from these properties.
 */
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;


namespace Evdavia.UNISQL.Hints
{
    public class WorkerTableHint
    {
        [XmlAttribute("name")]
        public string Name { get; set; }

        [XmlElement("addjoin")]
        public AddJoinHint AddJoin { get; set; }
        [XmlElement("addfilter")]
        public AddFilterHint AddFilter { get; set; }

        /// <summary>
        /// Index hints are nested as addindex elements inside a single addindexes wrapper element.
        /// </summary>
        [XmlArray("addindexes")]
        [XmlArrayItem("addindex")]
        public AddIndexHint[] AddIndexes { get; set; }
    }
}
