Imports System.IO.Pipes
Imports Sage.BI.ExcelFunctions.RDAtoRDBridge
Imports System.Threading

''' <summary>
''' Serves requests from the spreadsheet-functions add-in over a named pipe. It takes one client
''' connection at a time, with one request and one reply per connection.
''' </summary>
Class RDACommsIPCServer
    Private Shared _npserver As NamedPipeServerStream
    Private Shared _serverstarted As Boolean = False
    Private Shared _reloadrdadddin_confignametoactivate As String = ""
    'This must match the constant in the client code since the client code
    'does the parsing of the result and parses based on the delimiter defined in
    'that assembly.
    Private Const CONST_LIST_DELIMITER As String = "^%&LISTDELIMITER&%^"
    Private Shared GotLayoutListResult As Boolean = False
    Private Shared result As String = ""

    Friend Shared Sub EnsureServerStarted()
        If Not _serverstarted Then
            Dim pipename As String
            ' The process ID is appended so each Excel process gets its own pipe. For example,
            ' process 4321 listens on the prefix followed by "_4321", and a client has to build
            ' the same name to connect.
            Dim copyName As String = System.Diagnostics.Process.GetCurrentProcess.Id
            pipename = "RDASERVER_9629a2ae-0505-446e-b89f-98e7a4597066_" & copyName
            ' At most one instance may exist for this name, and creating a second would throw. The
            ' started flag keeps that from happening.
            _npserver = New NamedPipeServerStream(pipename, PipeDirection.InOut, 1, _
                                                  Protocol.TransmissionMode, PipeOptions.Asynchronous, 10, 10)
            _serverstarted = True
            Dim _listenthread As New Thread(AddressOf ListenForRequest)
            _listenthread.Name = "RDSERVERTHREAD"
            ' Background thread, so a thread blocked waiting for a client does not keep the
            ' process alive.
            _listenthread.IsBackground = True
            _listenthread.Start()
        End If
    End Sub

    Private Shared Sub ListenForRequest()
        Do
            'success, or failure are both okay, just so long as the awaiter doesn't time out
            '(and we don't throw an exception because the server is already running)
            _npserver.WaitForConnection()
            Protocol.WaitForPipeDrain(_npserver)
            'Why the call above instead of asynchronous":
            'BeginWaitForConnection used BeginWaitForPipeDrain, which ALWAYS throws a timeout exception
            '(so even if the client connects and sends data, we fall to this next statement)
            _npserver.ReadMode = PipeTransmissionMode.Byte
            Dim data() As Byte = Answer(_npserver)
            _npserver.Write(data, 0, data.Length)
            ' Waits until the client has read the reply, so disconnecting does not cut it off.
            Protocol.WaitForPipeDrain(_npserver)
            _npserver.Disconnect()
        Loop
    End Sub

    ''' <summary>
    ''' Reads one request from the pipe and makes its reply (also for the X3 bridge's pipe, IPCServer).
    ''' </summary>
    Friend Shared Function Answer(ByVal pipe As NamedPipeServerStream) As Byte()
        Dim data() As Byte = New Byte() {}
        Dim request As Request
        Try
            ' Any failure in reading or handling the request becomes a FAIL reply, so the
            ' client always gets an answer.
            request = Protocol.GetRequest(pipe)
            Select Case request.RequestType
                Case RDAToRDRequest.RequestTypes.ReloadRDAAddIn
                    ' Kept so a later GetReloadAddinConfigName request can return it.
                    _reloadrdadddin_confignametoactivate = request.Data

                    'This is a hack, we need to get the client to the 'UnRegisterEvdaviaToRDA Function,
                    'and I've gotten in here - now, I need to cause another thread to spawn, and kill this one, so that
                    'I can call . UnAttachFromEvdavia() - They precede trying to change the folder, by trying to see if
                    'evdavia needs to save itself, and as it turns out, opening dialogs complicates the folder renaming. 
                    Dim thread1 As Thread
                    ' The reload runs on its own thread, which waits two seconds first, so this
                    ' thread can send its reply and disconnect.
                    Dim start1 As ThreadStart = New ThreadStart(AddressOf BeginReloadAddIn)
                    thread1 = New Thread(start1)
                    thread1.Start()
                    data = Protocol.MakeResponseMessage(Response.ResponseTypes.SUCCESS, " ") ' so that we have something to interpret
                    'at the client...if this text, well, we are lucky.
                Case RDAToRDRequest.RequestTypes.ReloadRDAAddIn_GetMultiVerConfigNameToActivate
                    ' An unset name is sent as a single space, the same placeholder the other
                    ' replies use.
                    data = Protocol.MakeResponseMessage(Response.ResponseTypes.SUCCESS, If(String.IsNullOrEmpty(_reloadrdadddin_confignametoactivate), " ", _reloadrdadddin_confignametoactivate))
                Case RDAToRDRequest.RequestTypes.OpenManageLayouts
                    Dim thread2 As Thread
                    Dim start2 As ThreadStart = New ThreadStart(AddressOf BeginLaunchWizard)
                    thread2 = New Thread(start2)
                    thread2.SetApartmentState(ApartmentState.STA)
                    thread2.Start()
                    data = Protocol.MakeResponseMessage(Response.ResponseTypes.SUCCESS, " ") ' so that we have something to interpret
                    'at the client...if this text, well, we are lucky.
                Case RDAToRDRequest.RequestTypes.GetListOfLayouts
                    'We need to get the layout list from the evdaviacontrol
                    'on the UI thread - if this turns out to be a problem with
                    'deadlocks, then make this call into an asynchronous one
                    'and make the client side poll while it itself calls a GetLayouts
                    'which retrieves the result from the server and processes it.
                    Dim layoutNameList As List(Of String) = Nothing
                    ' This local hides the shared field of the same name.
                    Dim result As String = ""
                    ' Invoke is synchronous: the pipe thread waits for the UI thread to build the
                    ' list, and the client waits with it.
                    layoutNameList = DirectCast(ThisAddIn.Invoke(New ParameterlessReturnsStringListDelegate(AddressOf GetLayoutList2)), List(Of String))
                    If layoutNameList Is Nothing Then
                        layoutNameList = New List(Of String)
                    End If
                    ' For example, {"A", "B"} becomes "A^%&LISTDELIMITER&%^B", and no layouts give
                    ' an empty string.
                    result = String.Join(CONST_LIST_DELIMITER, layoutNameList)
                    data = Protocol.MakeResponseMessage(Response.ResponseTypes.SUCCESS, result)
                Case RDAToRDRequest.RequestTypes.GenerateThisLayout
                    Dim thread3 As Thread
                    Dim start3 As ThreadStart = New ThreadStart(Sub() BeginGenerateLayout(request.Data))
                    thread3 = New Thread(start3)
                    thread3.SetApartmentState(ApartmentState.STA)
                    thread3.Start()
                    data = Protocol.MakeResponseMessage(Response.ResponseTypes.SUCCESS, " ") ' so that we have something to interpret
                    'at the client...if this text, well, we are lucky.
                Case Else
                    ' Lands in the catch below and goes back as a FAIL reply.
                    Throw New Exception("Unhandled IPC request type " + request.RequestType.ToString)
            End Select
        Catch ex As Exception
            data = Protocol.MakeResponseMessage(Response.ResponseTypes.FAIL, ex.Message)
        End Try
        Return data
    End Function

    ''' <summary>
    ''' Queues the wizard on the add-in dispatcher after a one second pause and returns without
    ''' waiting. The result is always False.
    ''' </summary>
    Private Shared Function BeginLaunchWizard() As Boolean
        System.Threading.Thread.Sleep(1000)
        Globals.ThisAddIn.Dispatcher.BeginInvoke(New System.Windows.Forms.MethodInvoker(AddressOf LaunchWizardForLoad))
    End Function
    ''' <summary>
    ''' BeginInvoke returns at once, so this thread does not wait for generation to finish.
    ''' </summary>
    Private Shared Function BeginGenerateLayout(ByVal layoutName As String) As Boolean
        Globals.ThisAddIn.Dispatcher.BeginInvoke(New ParameterStringReturnsVoidDelegate(AddressOf GenerateLayout), layoutName)
    End Function
    ''' <summary>
    ''' Failures go to AppErrorHandler and leave the shared result as an empty string.
    ''' </summary>
    Private Shared Function BeginGetListOfLayouts() As Boolean
        System.Threading.Thread.Sleep(1000)

        Dim layoutNameList As List(Of String) = Nothing
        Try
            layoutNameList = DirectCast(ThisAddIn.Invoke(New ParameterlessReturnsStringListDelegate(AddressOf GetLayoutList)), List(Of String))
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
        If layoutNameList Is Nothing Then layoutNameList = New List(Of String)
        result = String.Join(CONST_LIST_DELIMITER, layoutNameList)
    End Function
    Private Shared Function BeginReloadAddIn() As Boolean
        System.Threading.Thread.Sleep(2000)

        ' Invoke blocks this worker until ReloadAddIn has finished on the UI thread.
        ThisAddIn.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf ReloadAddIn))

    End Function

    ''' <summary>
    ''' Finds the functions XLL by name in Excel's 1-based AddIns collection, then turns Installed
    ''' off and on again to unload and reload it. If it isn't found, nothing happens.
    ''' </summary>
    Private Shared Function ReloadAddIn() As Boolean
        Dim int_rdAddinPosition As Integer = -1
        ' This pause runs on the UI thread, so Excel does not respond during it.
        System.Threading.Thread.Sleep(1000)
        For int_I As Integer = 1 To Globals.ThisAddIn.Application.AddIns.Count
            If Globals.ThisAddIn.Application.AddIns(int_I).Name = "Sage.BI.ExcelFunctions1.1.xll" Then
                int_rdAddinPosition = int_I
                Exit For
            End If
        Next int_I
        If int_rdAddinPosition <> -1 Then
            Globals.ThisAddIn.Application.AddIns(int_rdAddinPosition).Installed = False
            Globals.ThisAddIn.Application.AddIns(int_rdAddinPosition).Installed = True
        End If
    End Function


    Private Delegate Function ParameterlessReturnsStringListDelegate() As List(Of String)
    Private Delegate Sub ParameterStringReturnsVoidDelegate(ByVal layoutName As String)
    Private Delegate Function Del1() As Boolean

    
End Class
