/*
 * Holds one index name, which XML serialization reads and writes as its element's text content.
 */
using System;
using System.Xml.Serialization;

namespace Evdavia.UNISQL.Hints
{
    public class AddIndexHint
    {
        string _Index;

        [XmlText]
        public string Index { get { return _Index; } set {_Index=value;} }
    }
}
