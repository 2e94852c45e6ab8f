#Region "Imports"
Imports System.IO.Pipes
Imports Sage.BI.ExcelFunctions.RDAtoRDBridge
#End Region

''' <summary>
''' Class for spawning a new thread to start server, this allows to run an async server with VSTO
''' </summary>
''' <remarks></remarks>
Partial Friend Class IPCServer

#Region "Global Variables"

    Private Shared _npserver As NamedPipeServerStream
    Private Shared _serverstarted As Boolean = False

#End Region


#Region "Methods"

#Region "PublicMethods"

    ''' <summary>
    ''' Spawns a Server in a new thread
    ''' </summary>
    ''' <param name="pipeName">Name of the pipe to open in Syracuse</param>
    ''' <remarks>The pipe needs to match with the one defined in Syracuse in order to get the connection
    ''' flowing.
    ''' </remarks>
    Friend Shared Sub EnsureServerStarted(ByVal pipeName As String)
        ' Only the first call creates the pipe and the listener thread; later calls are
        ' ignored, even with a different pipeName.
        If Not _serverstarted Then
            ' Allows one server instance, in 032's transmission mode (message mode where there is one)
            ' with overlapped I/O, and 10-byte in and out buffers.
            _npserver = New NamedPipeServerStream(pipeName, PipeDirection.InOut, 1, Protocol.TransmissionMode, PipeOptions.Asynchronous, 10, 10)
            ' Set only after the constructor succeeds, so a call that fails can be retried.
            _serverstarted = True
            Dim d1 As New Threading.ThreadStart(AddressOf ListenForRequest)
            'D1 object calls the function in Current class
            Dim thread1 As New Threading.Thread(d1) ' Thread is attached to D1, means thread will execute method related in ListenForRequest method
            'Thread name is used to query the thread list
            thread1.Name = "RDAddInSERVERTHREAD"
            'This is to kill the threads in Background mode if Foreground thread is killed. Thread will be killed if foreground kills
            thread1.IsBackground = True
            thread1.Start()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' One client at a time, one request and one reply per connection (032's framing), answered as
    ''' the pipe of the spreadsheet-functions add-in answers them (RDACommsIPCServer.Answer).
    ''' </summary>
    Private Shared Sub ListenForRequest()
        Do
            _npserver.WaitForConnection()
            Protocol.WaitForPipeDrain(_npserver)
            _npserver.ReadMode = PipeTransmissionMode.Byte
            Dim data() As Byte = RDACommsIPCServer.Answer(_npserver)
            _npserver.Write(data, 0, data.Length)
            Protocol.WaitForPipeDrain(_npserver)
            _npserver.Disconnect()
        Loop
    End Sub


    Private Delegate Function Del1() As String

#End Region

End Class
