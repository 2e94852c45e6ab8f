Imports System.IO.Pipes
Imports System.Text

Namespace ZenlaLintoSyracuseBridge

    ''' <summary>
    ''' Client of the X3 (Syracuse) bridge's pipe: each ribbon command of the X3 group goes to the
    ''' bridge as one message, the command's name and its argument ("OnTableGrow|1"). The bridge
    ''' itself is a separate program; without it the connect fails and the ribbon ignores that.
    ''' </summary>
    Public Class X3AddInIPCClient
        Private Const CONNECT_TIMEOUT_MS As Integer = 2000
        Private ReadOnly _pipeName As String

        Public Sub New(ByVal PipeName As String)
            _pipeName = PipeName
        End Sub

        Private Sub Send(ByVal Command As String, Optional ByVal Argument As Object = Nothing)
            Using client As New NamedPipeClientStream(".", _pipeName, PipeDirection.Out)
                client.Connect(CONNECT_TIMEOUT_MS)
                Dim data() As Byte = Encoding.UTF8.GetBytes(If(Argument Is Nothing, Command, Command & "|" & Convert.ToString(Argument)))
                client.Write(data, 0, data.Length)
                client.Flush()
            End Using
        End Sub

        Public Sub Connect()
            Send("Connect")
        End Sub

        Public Sub ServerSettings()
            Send("ServerSettings")
        End Sub

        Public Sub Settings()
            Send("Settings")
        End Sub

        Public Sub RefreshAll()
            Send("RefreshAll")
        End Sub

        Public Sub SaveToX3()
            Send("SaveToX3")
        End Sub

        Public Sub SageIntelligenceSettings()
            Send("SageIntelligenceSettings")
        End Sub

        Public Sub ToggleShowActionPanel(ByVal Show As Boolean)
            Send("ToggleShowActionPanel", Show)
        End Sub

        Public Sub OnTableGrow(ByVal OptionIndex As Integer)
            Send("OnTableGrow", OptionIndex)
        End Sub

        Public Sub OnTableShrink(ByVal OptionIndex As Integer)
            Send("OnTableShrink", OptionIndex)
        End Sub
    End Class

End Namespace
