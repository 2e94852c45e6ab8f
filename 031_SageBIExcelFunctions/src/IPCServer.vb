' Runs a named-pipe server inside the add-in's process so a client can query the in-memory
' database, read the workbook's config file, fetch account lists and trigger add-in actions.
' EnsureServerStarted creates one pipe instance and a background thread, and ListenForRequest
' serves one request per connection in an endless loop: wait, read a Request through Protocol,
' dispatch on its type, write one response, drain, disconnect. Work that touches the add-in goes
' through ThisAddIn.Invoke or Invoke2, while the flag requests set ThisAddIn directly from the
' pipe thread. XML queries run against the database stored by SetMemDB, so it should be set before
' such requests arrive.
Imports System.IO
Imports System.IO.Pipes
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports Sage.BI.ExcelFunctions.RDAtoRDBridge
Imports Sage.BI.Data.MemoryDB
Imports Sage.BI.DiagnosticLogger
Imports Sage.BI.CurrencyManagement
Imports ADO = ADODB
Imports System.Windows.Forms


Class IPCServer


    Private Delegate Function Del1() As String
    ''' <summary>
    ''' Signature handed to ThisAddIn.Invoke2 for handlers that take the request's data string and
    ''' return the reply text.
    ''' </summary>
    Private Delegate Function Del2(arg As String) As String
    Private Delegate Sub ParameterlessReturnsVoidDelegate()
    Private Delegate Sub ParameterStringReturnsVoidDelegate(ByVal str As String)

    ''' <summary>
    ''' The only pipe instance, shared by every connection in turn; it is reused after each
    ''' Disconnect rather than recreated.
    ''' </summary>
    Private Shared _npserver As NamedPipeServerStream
    Private Shared _serverstarted As Boolean = False

    ''' <summary>
    ''' Database that XMLSELECTQueryProcessor.Execute runs ExecuteXMLQuery requests against; while
    ''' it is Nothing those requests fail, and the client gets a FAIL reply.
    ''' </summary>
    Private Shared _memdb As Database

    Friend Shared Sub SetMemDB(memdb As Database)
        _memdb = memdb
    End Sub


    Friend Shared Sub EnsureServerStarted()
        If Not _serverstarted Then
            ' The pipe name ends with the current process ID, so each host process has its own
            ' pipe and a client must know that ID to connect; one server instance is allowed, with
            ' 10-byte in and out buffers.
            _npserver = New NamedPipeServerStream("RDASERVER_0bf6a1a8-6a88-4653-ab43-01fc8f248c93_" & System.Diagnostics.Process.GetCurrentProcess().Id, PipeDirection.InOut, 1, Protocol.TransmissionMode, PipeOptions.Asynchronous, 10, 10)

            ' Set before the thread starts, so later calls neither create a second pipe nor start
            ' a second listener.
            _serverstarted = True

            'BACKGROUND THREAD
            Dim ts As New System.Threading.ThreadStart(AddressOf ListenForRequest)
            Dim t As New System.Threading.Thread(ts)
            t.Name = "RDASERVERTHREAD"
            ' A background thread does not keep the process alive when it shuts down, even though
            ' the listener loop never ends.
            t.IsBackground = True
            t.Start()
        End If
    End Sub


    Private Shared Sub ShowRDATaskPane()
        ThisAddIn.mnu_ShowTaskPane2()
    End Sub

    Private Shared Sub StartRDAddInDataLoad()
        ThisAddIn.StartManualDataLoad()
    End Sub


    ''' <summary>
    ''' Runs through ThisAddIn.Invoke from BeginUpdateListOfLayouts; the list is cleared first, so
    ''' if the bridge call fails the list stays empty and the error is thrown.
    ''' </summary>
    Private Shared Sub ClearAndUpdateLayoutsList()
        'Before filling the list we clear the list and its own source
        ThisAddIn.ClearLayoutsList()

        Dim rdc As New RDAtoRDBridge.RDIPCClient
        Dim sItems As New List(Of String)
        sItems = rdc.GetListOfLayouts()
        If rdc.Error IsNot Nothing Then 'If a error happened
            ' A timeout is swapped for the add-in's own bridge-timeout error; any other error is
            ' rethrown as it is.
            If TypeOf rdc.Error Is TimeoutException Then
                Throw ThisAddIn.GetRDBridgeTimeOutError()
            Else
                Throw rdc.Error
            End If
        End If

        ' Items are added in the order the bridge returned them.
        For Each sItem As String In sItems
            AddLayoutsListItem(sItem)
        Next
    End Sub


    Private Shared Sub AddLayoutsListItem(strItem As String)
        ThisAddIn.AddLayoutsListItem(strItem)
    End Sub


    ''' <summary>
    ''' Any exception while reading or handling the request becomes a FAIL response
    ''' carrying its message, so the client still gets a reply.
    ''' </summary>
    Private Shared Sub ListenForRequest()
        Do
            'Wait for the RDA to establish a connection
            _npserver.WaitForConnection()
            Protocol.WaitForPipeDrain(_npserver) 'For good measure


            ' Set to byte or message transmission mode according to pipe connection.
            _npserver.ReadMode = PipeTransmissionMode.Byte
            Dim rc() As Byte
            rc = {} 'Default the response to Nothing

            Try

                ' Reads exactly one request per connection; a read or parse failure is caught
                ' below and answered with FAIL.
                Dim req As Request = Protocol.GetRequest(_npserver)

                Select Case req.RequestType
                    Case Request.RequestTypes.ExecuteXMLQuery
                        rc = Protocol.MakeResponseMessage(RDAtoRDBridge.Response.ResponseTypes.Success, ExecuteIMDBXMLQueryRequestAndGetSerializedResultSet(req.Data))
                        Exit Select

                    Case Request.RequestTypes.ShowTaskPane
                        ' Task pane and data-load requests are run through ThisAddIn.Invoke, and
                        ' the reply is a Success carrying a single space, which acknowledges the
                        ' request and carries no data.
                        ThisAddIn.Invoke(New MethodInvoker(AddressOf ShowRDATaskPane))
                        rc = Protocol.MakeResponseMessage(RDAtoRDBridge.Response.ResponseTypes.Success, " ")

                    Case Request.RequestTypes.GetConfigFileText
                        Dim fullPath As String = ""
                        fullPath = ThisAddIn.CurrentWorkbookRDAConfigFilePath
                        ' If the path is empty or the file is missing, the exception is returned to
                        ' the client as FAIL.
                        Dim fileContents = IO.File.ReadAllText(fullPath)
                        ' Template string resource IDs in the file are replaced before the text is
                        ' sent.
                        fileContents = IntegratedStringResourceTable.ReplaceTemplateStringResourceID(fileContents)
                        rc = Protocol.MakeResponseMessage(RDAtoRDBridge.Response.ResponseTypes.Success, fileContents)

                    Case Request.RequestTypes.GetAccountsForLink
                        ' The request's data string is passed on to GetAccountsForLink through
                        ' ThisAddIn.Invoke2; the serialized XML it returns becomes the reply.
                        Dim lines As String = ThisAddIn.Invoke2(New Del2(AddressOf GetAccountsForLink), req.Data)
                        rc = Protocol.MakeResponseMessage(RDAtoRDBridge.Response.ResponseTypes.Success, lines)

                    Case Request.RequestTypes.GetMaxSizeInBytesForAllAccountsLink
                        ' The single space only fills the Del2 argument; the handler ignores it.
                        Dim result As String = ThisAddIn.Invoke2(New Del2(AddressOf GetMaxSizeInBytesForAllAccountsLink), " ")
                        rc = Protocol.MakeResponseMessage(RDAtoRDBridge.Response.ResponseTypes.Success, result)


                    Case Request.RequestTypes.StartRDAddInDataLoad
                        ThisAddIn.Invoke(New MethodInvoker(AddressOf StartRDAddInDataLoad))
                        rc = Protocol.MakeResponseMessage(RDAtoRDBridge.Response.ResponseTypes.Success, " ")

                    Case Request.RequestTypes.TurnOnAutoDataLoad
                        ' The auto-load flag is set directly on this pipe thread, not through
                        ' Invoke.
                        ThisAddIn.AutoLoadData = True
                        rc = Protocol.MakeResponseMessage(RDAtoRDBridge.Response.ResponseTypes.Success, " ")

                    Case Request.RequestTypes.TurnOffAutoDataLoad
                        ThisAddIn.AutoLoadData = False
                        rc = Protocol.MakeResponseMessage(RDAtoRDBridge.Response.ResponseTypes.Success, " ")

                    Case Request.RequestTypes.GetAccountsForAttribute
                        Dim lines As String = ThisAddIn.Invoke2(New Del2(AddressOf GetAccountsForAttribute), req.Data)
                        rc = Protocol.MakeResponseMessage(RDAtoRDBridge.Response.ResponseTypes.Success, lines)

                    Case Request.RequestTypes.UpdateLayoutsList
                        ' The layouts refresh runs on a new STA thread that in turn invokes
                        ' ClearAndUpdateLayoutsList, so Success is sent before the refresh
                        ' finishes and errors from the refresh never reach this reply.
                        Dim ms = New ThreadStart(Sub() BeginUpdateListOfLayouts())
                        Dim mth = New Thread(ms)
                        mth.SetApartmentState(ApartmentState.STA)
                        mth.Start()
                        rc = Protocol.MakeResponseMessage(RDAtoRDBridge.Response.ResponseTypes.Success, " ")

                    Case Else
                        ' An unrecognised request type is answered as FAIL with this message, like
                        ' any other exception.
                        Throw New Exception("Unhandled IPC request type " & req.RequestType.ToString())
                End Select

            Catch ex As Exception
                ' Only the exception message reaches the client; the stack and type are dropped.
                rc = Protocol.MakeResponseMessage(RDAtoRDBridge.Response.ResponseTypes.FAIL, ex.Message)
            End Try

            'Send the response
            _npserver.Write(rc, 0, rc.Length)

            ' Waits until the client has read the reply before the pipe is disconnected, so the
            ' bytes are not lost.
            Protocol.WaitForPipeDrain(_npserver) 'Ensures the data is flushed and read by the other party


            ' Disconnecting frees the single instance so the next loop pass can accept a new
            ' client on the same pipe.
            _npserver.Disconnect() 'Disconnects it not the connection, this implies that when the GUI trie to reestablish the connection it will be ready to wait on this availability  
        Loop

    End Sub

    Private Shared Sub BeginUpdateListOfLayouts()
        ThisAddIn.Invoke(New MethodInvoker(AddressOf ClearAndUpdateLayoutsList))
    End Sub


    ''' <summary>
    ''' Deserializes a ConfigQuery from the request XML, runs it on _memdb and returns the result
    ''' set serialized as XML; no special variables are passed, so placeholders in WHERE values stay
    ''' as literal text.
    ''' </summary>
    Private Shared Function ExecuteIMDBXMLQueryRequestAndGetSerializedResultSet(xmlQuery As String) As String
        Dim querySerializer As New XmlSerializer(GetType(Sage.BI.ExcelFunctions.Configuration.ConfigQuery))
        Dim configQuery As Sage.BI.ExcelFunctions.Configuration.ConfigQuery = Nothing
        Dim ms As New StringReader(xmlQuery)
        Dim readerSettings As New XmlReaderSettings()
        ' With DTDs prohibited and no resolver, a document that declares a DTD throws on read and
        ' the client gets FAIL.
        readerSettings.DtdProcessing = DtdProcessing.Prohibit
        readerSettings.XmlResolver = Nothing
        configQuery = DirectCast(querySerializer.Deserialize(XmlReader.Create(ms, readerSettings)), Sage.BI.ExcelFunctions.Configuration.ConfigQuery)
        Return Serializer.SerializeResultSetToXML(XMLSELECTQueryProcessor.Execute(configQuery, _memdb, Nothing, Nothing))
    End Function

    ''' <summary>
    ''' Flattens an account into number, description, company, then alternating attribute name and
    ''' value; for example, one attribute Region=North gives five items ending "Region", "North".
    ''' </summary>
    Private Shared Function GetAccountDetailsArray(acc As Account) As String()
        Dim result As New List(Of String)
        result.Add(acc.AccountNumber)
        result.Add(acc.AccountDescription)
        result.Add(acc.Company)

        If Not acc.Attributes Is Nothing Then
            For Each attrName In acc.Attributes.Keys
                result.Add(attrName)
                result.Add(acc.Attributes(attrName))
            Next
        End If

        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Called by the expression evaluator once per operand; matches are appended to accountsList
    ''' without checking for duplicates, so an account matched by two operands appears twice. The 0
    ''' returned carries no data.
    ''' </summary>
    Private Shared Function AccumAccounts(ByRef accountsList As List(Of String()), gllinkOperand As GLLinkOperand) As Double

        Dim matchingAccts As Dictionary(Of String, Account) = FinancialReportingBase.GetMatchingAccounts(gllinkOperand, "", Nothing, Nothing)

        accountsList.AddRange(From acc In matchingAccts.Values Select GetAccountDetailsArray(acc))

        Return 0
    End Function


    ''' <summary>
    ''' The first parameter is a GL link expression and the optional second is a maximum line count;
    ''' a missing, unparsable or non-positive count returns every account. Returns the XML list of
    ''' account arrays, or with ReturnSizeOnly its size in bytes as text.
    ''' </summary>
    Private Shared Function GetAccountsForLink(paramString As String, Optional ReturnSizeOnly As Boolean = False) As String
        Dim paramsFromRequest() As String = RDAtoRDBridge.Request.GetParamsFromString(paramString)
        Dim returnValue As String = ""
        Dim accountsList As New List(Of String())
        Dim strGLLink As String = ""
        Dim intMaxLines As Integer = -1
        If Not paramsFromRequest Is Nothing AndAlso paramsFromRequest.Length > 0 Then
            strGLLink = paramsFromRequest(0)
            If paramsFromRequest.Length > 1 Then
                Dim strIntMaxLines As String = paramsFromRequest(1)
                If Not String.IsNullOrEmpty(strIntMaxLines) Then
                    If Not Integer.TryParse(strIntMaxLines, intMaxLines) Then
                        intMaxLines = -1
                    End If
                End If
            End If
        End If
        Dim gllinkExpression As New GLLinkExpression(strGLLink)
        gllinkExpression.Evaluate(Function(gllinkoperand As GLLinkOperand) AccumAccounts(accountsList, gllinkoperand))
        Dim accountsToReturn As List(Of String())
        ' Takes the first intMaxLines accounts; for example, a limit of 2 with 5 matches returns
        ' 2, and a limit of 10 with 3 matches returns all 3.
        If intMaxLines > 0 Then
            Dim totalAcctsCount As Integer = accountsList.Count
            accountsToReturn = New List(Of String())
            For i As Integer = 1 To intMaxLines
                If i > totalAcctsCount Then
                    Exit For
                Else
                    accountsToReturn.Add(accountsList(i - 1))
                End If
            Next
        Else
            accountsToReturn = accountsList
        End If
        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(List(Of String())))
        Dim success As Boolean = False
        If ReturnSizeOnly Then
            'this functionality usually does not provide anything any different to what we get from the else, but it was brought here for future-proofing
            'in case at any point in the near future the XML string is written to a file and/or sent in a zip package
            'then we route the deprecated apis to this code and use this function instead
            Try
                ' Serializes to a temp file with StreamWriter's default UTF-8 encoding and reports
                ' that file's length in bytes.
                Dim tempFileName As String = System.IO.Path.GetTempFileName()
                Dim fw As New System.IO.StreamWriter(tempFileName)
                serializer.Serialize(fw, accountsToReturn)
                fw.Close()
                returnValue = FileIO.FileSystem.GetFileInfo(tempFileName).Length
                System.IO.File.Delete(tempFileName)
            Catch ex As Exception
                'This is here, so if anything happens to the writing of the file,
                'we will do the already normal string serializing calculation of the file
            Finally
                success = True
            End Try
        End If
        ' Builds the XML in memory for normal replies, and is the fallback for the size path.
        If Not ReturnSizeOnly OrElse (ReturnSizeOnly AndAlso Not success) Then
            Dim fw As New System.IO.StringWriter()
            serializer.Serialize(fw, accountsToReturn)
            returnValue = fw.ToString()
            fw.Close()
            If ReturnSizeOnly Then
                ' The size is the UTF-8 byte count of the in-memory XML text.
                returnValue = System.Text.Encoding.UTF8.GetByteCount(returnValue)
            End If
        End If
        Return returnValue
    End Function

    Private Shared Function AccumAccountsForAttribute(ByRef accountsList As List(Of String()), gllinkOperand As GLLinkOperand, attributeName As String, attributeValue As String) As Double

        Dim matchingAccts As Dictionary(Of String, Account) = FinancialReportingBase.GetMatchingAccounts(gllinkOperand, "", Nothing, New Object() {attributeName, attributeValue})

        accountsList.AddRange(From acc In matchingAccts.Values Select GetAccountDetailsArray(acc))

        Return 0
    End Function

    ''' <summary>
    ''' The parameters are the attribute name, the attribute value and an optional maximum line
    ''' count; every account is searched through the "*" expression and filtered by that name and
    ''' value.
    ''' </summary>
    Private Shared Function GetAccountsForAttribute(paramString As String) As String
        Dim paramsFromRequest() As String = RDAtoRDBridge.Request.GetParamsFromString(paramString)
        Dim returnValue As String = ""
        Dim accountsList As New List(Of String())
        Dim accNo As String = ""
        Dim attrValue As String = ""
        Dim intMaxLines As Integer = -1
        If Not paramsFromRequest Is Nothing AndAlso paramsFromRequest.Length > 0 Then
            accNo = paramsFromRequest(0)
            attrValue = paramsFromRequest(1)
            If paramsFromRequest.Length > 2 Then
                Dim strIntMaxLines As String = paramsFromRequest(2)
                If Not String.IsNullOrEmpty(strIntMaxLines) Then
                    If Not Integer.TryParse(strIntMaxLines, intMaxLines) Then
                        intMaxLines = -1
                    End If
                End If
            End If
        End If
        Dim gllinkExpression As New GLLinkExpression("*")
        gllinkExpression.Evaluate(Function(gllinkoperand As GLLinkOperand) AccumAccountsForAttribute(accountsList, gllinkoperand, accNo, attrValue))
        Dim accountsToReturn As List(Of String())
        If intMaxLines > 0 Then
            Dim totalAcctsCount As Integer = accountsList.Count
            accountsToReturn = New List(Of String())
            For i As Integer = 1 To intMaxLines
                If i > totalAcctsCount Then
                    Exit For
                Else
                    accountsToReturn.Add(accountsList(i - 1))
                End If
            Next
        Else
            accountsToReturn = accountsList
        End If
        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(List(Of String())))
        Dim fw As New System.IO.StringWriter()
        serializer.Serialize(fw, accountsToReturn)
        returnValue = fw.ToString()
        fw.Close()
        Return returnValue
    End Function

    Private Shared Function GetMaxSizeInBytesForAllAccountsLink(dummyParamToSatisfyDel2DelegateSignature As String) As String
        Dim returnValue As String
        ' Asks for every account ("*") with no line limit (-1) and returns only the byte size of
        ' the resulting XML.
        returnValue = GetAccountsForLink(RDAtoRDBridge.Request.MakeParamsString(New String() {"*", "-1"}), True)
        Return returnValue
    End Function

End Class
