/*
 * Holds one filter string that XML serialization reads and writes as the enclosing element's text,
 * not as a child element.
 */
using System.Xml.Serialization;
namespace Evdavia.UNISQL.Hints
{
     public class AddFilterHint
     {
        #region [Props/Methods] 
        #region Filter
        private string _filter;

        [XmlText]
         public string Filter
         {
             get { return this._filter; }
             set { this._filter = value; }
         }
        #endregion Filter
        #endregion [Props/Methods] 
    }
}
