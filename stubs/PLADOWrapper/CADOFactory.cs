// Stand-in for PLADOWrapper.CADOFactory, the product's COM server that makes ADODB objects for
// .NET callers (031's transaction drill-down and SecString): it hands out the ADODB stand-in's
// connection, recordset, command and text stream.
using System.Runtime.InteropServices;

namespace PLADOWrapper
{
    [ComVisible(true)]
    [ProgId("PLADOWrapper.CADOFactory")]
    public class CADOFactory
    {
        public ADODB.Connection NewADODBConnection() => new ADODB.Connection();

        public ADODB.Recordset NewADODBRecordset() => new ADODB.Recordset();

        public ADODB.Command NewADODBCommand() => new ADODB.Command();

        public ADODB.Stream NewADODBStream() => new ADODB.Stream();
    }
}
