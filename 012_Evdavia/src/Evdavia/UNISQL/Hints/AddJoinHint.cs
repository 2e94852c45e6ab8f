using System.Xml.Serialization;

namespace Evdavia.UNISQL.Hints
{
    /// <summary>
    /// The join text of a worker table hint (&lt;addjoin&gt;).
    /// </summary>
    public class AddJoinHint
    {
        [XmlText]
        public string Join { get; set; }
    }
}
