Imports Xunit

' Under Mono, DataSet.ReadXml's first read of the configuration can fail while another test thread loads it too.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MetabaseAndResourcesTests

    Private ReadOnly mstrFolder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c) & "\"

    ''' <summary>022's MetabaseUpdates loads Evdavia.NET.Metabase.dll from the folder: its updates, run on an empty metabase, make its tables.</summary>
    <Fact>
    Public Sub MetabaseUpdatesMakeAnEmptyMetabasesTables()
        Dim updates As String() = New Evdavia.NET4.COM.Bridge().MetabaseUpdates(mstrFolder)
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "metabase_" & Guid.NewGuid().ToString("N") & ".svd")
        IO.File.WriteAllBytes(file, New Byte() {})
        Dim data As New ALDATA.CData("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file & ";")
        Try
            For Each update As String In updates
                data.ExecTransaction(update)
            Next
            Assert.True(data.TableExists("report"))
            Assert.True(data.TableExists("tenant_access"))
        Finally
            data.DisConnect()
            IO.File.Delete(file)
        End Try
    End Sub

    ''' <summary>022's ResourceStrings loads Evdavia.NET.Globalization.dll from the folder: the XML file's rows and columns.</summary>
    <Fact>
    Public Sub ResourceStringsAreTheXmlFilesRows()
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "<Resources><String><Type>L</Type><Key>TITLE</Key><Value>Reports</Value></String>" &
                                   "<String><Type>M</Type><Key>EMPTY</Key><Value /></String></Resources>")
        Try
            Dim arr As String(,) = New Evdavia.NET4.COM.Bridge().ResourceStrings(mstrFolder, file)
            Assert.Equal({2, 3}, {arr.GetLength(0), arr.GetLength(1)})
            Assert.Equal({"L", "TITLE", "Reports", "M", "EMPTY", ""}, arr.Cast(Of String)().ToArray())
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class
