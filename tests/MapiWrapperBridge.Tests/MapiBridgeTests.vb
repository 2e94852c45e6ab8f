Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Linq
Imports MapiWrapperBridge
Imports Xunit

' Mail through 016's calls, which reach 014 by ProgId; the MAPI33 stand-in keeps the store in a
' temporary folder named by MAPI33_STORE.
Public Class MapiBridgeTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own store folder, found through the environment variable set below, and
    ''' Dispose deletes it.
    ''' </summary>
    Private ReadOnly store As String = Path.Combine(Path.GetTempPath(), "mapi-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(store)
        Environment.SetEnvironmentVariable("MAPI33_STORE", store)
        ' Address-book lines are tab-separated first name, last name and address; the third
        ' entry's address has no "@", and it is left out of the recipient list tested below.
        File.WriteAllLines(Path.Combine(store, "addressbook.txt"), {
            "Ann" & vbTab & "Lee" & vbTab & "ann@example.com",
            "Bob" & vbTab & "Stone" & vbTab & "bob@example.com",
            "Cy" & vbTab & "Local" & vbTab & "cy"})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(store, True)
    End Sub

    Private Shared Function Prop(x As XElement, tag As String) As String
        ' Returns the text of the first prop child carrying the tag, or Nothing when the element
        ' has none.
        Return (From p In x.<prop> Where p.@tag = tag Select p.Value).FirstOrDefault()
    End Function

    <Fact>
    Public Sub SendEmail_PutsTheWholeMessageInTheOutbox()
        Dim a = Path.Combine(store, "a.txt"), b = Path.Combine(store, "b.csv")
        File.WriteAllText(a, "first")
        File.WriteAllText(b, "1;2")
        ' The To list names the recipient by display name with a trailing ";", and the body
        ' carries text after a CRLF that must not appear in the stored body value checked below.
        Call New Helper().SendEmail(Nothing, "Ann Lee;", "carl@example.org", "dora@example.org", "Report",
                                    "<html><b>hi</b></html>" & vbCrLf & "tail", {a, b}, True, Nothing)

        ' Single asserts that exactly one message file reached the Outbox.
        Dim msg = XElement.Load(Directory.GetFiles(Path.Combine(store, "Outbox")).Single())
        Assert.Equal("Report", Prop(msg, "0037001E"))
        Assert.Equal("<html><b>hi</b></html>", Prop(msg, "1013001E"))
        ' To is found in the address book; Cc and Bcc are not, and go as one-off addresses.
        Assert.Equal({"1 Ann Lee ann@example.com", "2 carl@example.org carl@example.org", "3 dora@example.org dora@example.org"},
                     msg.<recipient>.Select(Function(r) Prop(r, "0C150003") & " " & Prop(r, "3001001E") & " " & Prop(r, "3003001E")))
        Assert.Equal({"first", "1;2"},
                     msg.<attachment>.Select(Function(x) Text.Encoding.UTF8.GetString(Convert.FromBase64String(Prop(x, "37010102")))))
    End Sub

    <Fact>
    Public Sub SendEmail_MissingAttachmentSendsNothing()
        ' A missing attachment path must throw before any message is written, leaving the Outbox
        ' empty.
        Dim ex = Assert.ThrowsAny(Of Exception)(
            Sub() Call New Helper().SendEmail(Nothing, "ann@example.com", "", "", "x", "", {Path.Combine(store, "gone.txt")}, True, Nothing))
        Assert.Contains("Cannot find Attachment", ex.ToString())
        Assert.Empty(Directory.GetFiles(Path.Combine(store, "Outbox")))
    End Sub

    <Fact>
    Public Sub GetMapiRecipients_ListsAddressBookEntriesWithAnAddress()
        ' Each entry is returned as "display name,address".
        Assert.Equal({"Ann Lee,ann@example.com", "Bob Stone,bob@example.com"}, New MapiWrap().GetMapiRecipients(IntPtr.Zero))
    End Sub

    <Fact>
    Public Sub OpenMessageStoreFromFile_ListsSendersAndSubjectsOfTheInbox()
        ' Builds a folder tree with an empty "Gesendet" folder and two messages in "Posteingang",
        ' zipped into archive.pst; only the two "Posteingang" messages appear in the expected
        ' output.
        Dim src = Path.Combine(store, "pst")
        Directory.CreateDirectory(Path.Combine(src, "Gesendet"))
        Dim inbox = Directory.CreateDirectory(Path.Combine(src, "Posteingang")).FullName
        Dim messages = {<message><prop tag="0C1A001E">Ann Lee</prop><prop tag="0037001E">Budget</prop></message>,
                        <message><prop tag="0C1A001E">Bob Stone</prop><prop tag="0037001E">Q3</prop></message>}
        For i = 0 To 1
            messages(i).Save(Path.Combine(inbox, i & ".xml"))
        Next
        ZipFile.CreateFromDirectory(src, Path.Combine(store, "archive.pst"))

        ' Late-bound creation by ProgId; MapiConnected is set before use, and each message comes
        ' back as a Msg from "sender": subject line ending in CRLF, in file order.
        Dim wrapper = CreateObject("MapiWrapperWrapper.MapiWrapper")
        wrapper.MapiConnected = True
        Assert.Equal("Msg from ""Ann Lee"": Budget" & vbCrLf & "Msg from ""Bob Stone"": Q3" & vbCrLf,
                     wrapper.OpenMessageStoreFromFile(IntPtr.Zero, Path.Combine(store, "archive.pst")))
    End Sub
End Class
