/*
 * Carries a version string that XML serialization writes and reads as the element's text content.
 */
using System;
using System.Xml.Serialization;

namespace Evdavia.UNISQL.Hints
{
    public class ParserVersion
    {
        [XmlText]
        public string Version { get; set; }
    }
}
