Imports System.IO
Imports ALDATA
Imports GARMEFEN
Imports Xunit

Public Class GARMEFENTests

    ''' <summary>
    ''' A new folder named by a GUID on each call keeps one test's files apart from another's.
    ''' </summary>
    Private Shared Function TempFile(name As String) As String
        Dim folder = Path.Combine(Path.GetTempPath(), "garmefen_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, name)
    End Function

    ' Points CSAASDB("") at a new SaaS database, through ALDATA.ini beside ALDATA.dll.
    Private Shared Function NewSaasDB() As CData
        Dim file = TempFile("saas.svd")
        ' The Jet connection is given an empty file as its data source before the tables are
        ' created in it.
        IO.File.WriteAllBytes(file, New Byte() {})
        Dim conn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file & ";"
        Dim ini = Path.ChangeExtension(New Uri(GetType(CData).Assembly.CodeBase).LocalPath, ".ini")
        IO.File.WriteAllText(ini, "[SAASDB]" & vbCrLf & "ConnectionString=" & conn & vbCrLf)
        Dim data As New CData(conn)
        ' The three tables are what Currency walks: saas_country_currency links a country id to a
        ' currency master id, which is looked up in saas_currency_master.
        data.ExecTransaction("CREATE TABLE saas_country (id INTEGER PRIMARY KEY, name TEXT(255));" &
                             "CREATE TABLE saas_country_currency (id INTEGER PRIMARY KEY, fk_country_id INTEGER, fk_currency_master_id INTEGER);" &
                             "CREATE TABLE saas_currency_master (id INTEGER PRIMARY KEY);")
        Return data
    End Function

    <Fact>
    Public Sub CountryIsSavedAndReadBackByID()
        Dim data = NewSaasDB()
        Dim country As New CCountry
        country.Name = "Kenya"
        country.Save()
        Dim other As New CCountry
        other.Name = "Chile"
        other.Save()

        Dim read As New CCountry
        ' GetByID returns True and loads the fields when the id is found. For an id with no row,
        ' such as 99, it returns False.
        Assert.True(read.GetByID(country.ID))
        Assert.Equal("Kenya", read.Name)
        read.Name = "Kenia"
        read.Save()
        Dim again As New CCountry
        again.GetByID(country.ID)
        Assert.Equal("Kenia", again.Name)
        ' Two inserts and one save of an existing country leave two rows, so a second Save on a
        ' loaded country updates it in place.
        Assert.Equal(2, data.ExecuteScalar("SELECT COUNT(*) FROM saas_country"))
        Assert.False(again.GetByID(99))

        ' Currency follows the country's currency row to its currency master; read before that row is stored, it fails.
        Assert.ThrowsAny(Of Exception)(Function() again.Currency)
        ' The other country is linked to master 9, which has no row, while the saved country is
        ' linked to master 5. Getting 5 back shows the lookup follows the country's own link row.
        data.ExecTransaction("INSERT INTO saas_currency_master (id) VALUES (5);" &
                             "INSERT INTO saas_country_currency (fk_country_id, fk_currency_master_id) VALUES (" & other.ID & ", 9);" &
                             "INSERT INTO saas_country_currency (fk_country_id, fk_currency_master_id) VALUES (" & country.ID & ", 5);")
        Assert.Equal(5, again.Currency.ID)
    End Sub

    <Fact>
    Public Sub ControlReadsItsIniFile()
        Dim ini = TempFile("GARMEFEN.ini")
        ' The ini gives the same key in two sections, one with spaces around "=" and different
        ' case.
        IO.File.WriteAllText(ini, "[Main]" & vbCrLf & "Server = alpha" & vbCrLf & "[Other]" & vbCrLf & "server=beta" & vbCrLf)
        Dim control As New CControl(ini)
        ' Keys match regardless of case, and spaces around "=" are trimmed. Without a section name
        ' the lookup uses [Main], and a missing key gives an empty string instead of an error.
        Assert.Equal("alpha", control("Server"))
        Assert.Equal("beta", control("SERVER", "Other"))
        Assert.Equal("", control("Missing"))
    End Sub
End Class
