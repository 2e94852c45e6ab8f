/*
 * Converts result sets to and from XML shaped as resultset, columns/column with a name attribute,
 * and rows/row with a rownumber attribute holding values/value with val and isnull attributes.
 * Values are written through ToString with a separate null flag. Reading back restores nulls, but
 * every other value comes back as a string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Sage.BI.Data.MemoryDB
{
  public class Serializer
  {
    public static string SerializeResultSetToXML(IResultSet resultSet)
    {
      // Counter incremented inside the Select projection, giving rows the numbers 1, 2, 3 in
      // enumeration order.
      int rownumber = 0;

      var columns = new XElement("columns",
                                  resultSet.ColumnNames.Select(colname => new XElement("column", new XAttribute("name", colname))));

      var rows = new XElement("rows",
          resultSet.Rows.Select(row => new {
            rn=++rownumber,
            row
          }).Select(c => new XElement("row", new XAttribute("rownumber", c.rn), new XElement("values",
                                                                              c.row.Values.Select(value => new XElement("value", new XAttribute("val", value == null ? "" : value.ToString()), new XAttribute("isnull", value == null ? "true" : "false"))))))
                                );

      XElement xml = new XElement("resultset", columns, rows);
      return xml.ToString();
    }

    public static IResultSet DeserializeXMLToResultSet(string xml)
    {
      var rv = new ResultSet();

      XDocument d = XDocument.Parse(xml);

      //Array of column names
      var columns =
        d.Descendants("column").Select(column => column.Attribute("name").Value).ToArray();
      rv.SetColumns(columns);

      // Descendants finds row elements at any depth; the rownumber attribute is never read, so
      // rows are added in document order.
      var rows = d.Descendants("row").Select(row => row).ToList();

      foreach (var row in rows) {
        //List of columns values
        var valuelist = row.Descendants("value").Select(value => value).ToList();

        var rowvalues = new List<object>();

        foreach (var value in valuelist) {
          // A null is written as val="" with isnull="true", so the flag, not val, tells null apart
          // from an empty string.
          if (value.Attribute("isnull").Value == "true") {
            rowvalues.Add(null);
          }
          else {
            rowvalues.Add(value.Attribute("val").Value);
          }
        }
        rv.AddRow(rowvalues.ToArray());
      }

      return rv;
    }

  }
}
