Imports System.IO.Pipes
Imports System.Text
Imports Sage.BI.ExcelFunctions.RDAtoRDBridge
Imports Xunit

''' <summary>
''' The X3 bridge's server in the add-in (IPCServer), in the add-in started as ZenlaLinTests starts it, asked over its
''' pipe in 032's framing (length, type, UTF-8 text). Its layout list and wizard requests go through Dispatcher.Invoke,
''' which Mono lacks.
''' </summary>
Public Class X3ServerTests
    Private Shared ReadOnly PipeName As String = "ZenlaLinServer_test_" & Guid.NewGuid.ToString("N")

    Private Shared Function Ask(ByVal RequestType As RDAToRDRequest.RequestTypes, ByVal Text As String) As String
        Using client As New NamedPipeClientStream(".", PipeName, PipeDirection.InOut)
            client.Connect(5000)
            Dim body As Byte() = Encoding.UTF8.GetBytes(Text)
            Dim frame As Byte() = BitConverter.GetBytes(body.Length).Concat(BitConverter.GetBytes(CInt(RequestType))).Concat(body).ToArray
            client.Write(frame, 0, frame.Length)
            Dim header(7) As Byte
            client.Read(header, 0, 8)
            Dim answer(BitConverter.ToInt32(header, 0) - 1) As Byte
            Dim intRead As Integer = 0
            While intRead < answer.Length
                intRead += client.Read(answer, intRead, answer.Length - intRead)
            End While
            Return CType(BitConverter.ToInt32(header, 4), Response.ResponseTypes).ToString & ":" & Encoding.UTF8.GetString(answer)
        End Using
    End Function

    <Fact>
    Public Sub TheServerAnswersTheBridgesRequestsOneAfterAnother()
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(ZenlaLinTests).TypeHandle)
        IPCServer.EnsureServerStarted(PipeName)
        ' no reload of the functions add-in asked for: no configuration to activate
        Assert.Equal("SUCCESS: ", Ask(RDAToRDRequest.RequestTypes.ReloadRDAAddIn_GetMultiVerConfigNameToActivate, ""))
        Assert.Equal("FAIL:Unhandled IPC request type 42", Ask(CType(42, RDAToRDRequest.RequestTypes), "x"))
        Assert.Equal("SUCCESS: ", Ask(RDAToRDRequest.RequestTypes.ReloadRDAAddIn_GetMultiVerConfigNameToActivate, ""))
    End Sub
End Class
