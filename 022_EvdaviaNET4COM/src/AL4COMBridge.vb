''' <summary>
''' Loads .NET classes from assembly files at runtime and hands them to late-bound callers, mostly
''' as plain Object. GetObject is the shared loader: it resolves the assembly path, loads the file,
''' creates an instance with or without constructor arguments, and turns each failure into an
''' exception with a message. Integrator, ImportFile, MetabaseUpdates, ResourceStrings and
''' SQLPlannerBridge all go through it. SetIntegratorAssemly only takes effect if it is called
''' before Integrator, and SQLPlannerBridge keeps a reference to its parent Bridge so it can reuse
''' the same loader.
''' </summary>
Public Class Bridge
    Private mstrIntegratorDLL As String
    Private mstrIntegratorClass As String
    Public Sub SetIntegratorAssemly(ByVal IntegratorDLL As String, ByVal IntegratorClass As String)

        Me.mstrIntegratorDLL = IntegratorDLL
        Me.mstrIntegratorClass = IntegratorClass

    End Sub
    Public Function Integrator(ByVal Path As String) As Object

        Dim objIntegrator As Object
        'gets instance of Integrator, initializes it then returns it to the client

        Try


            objIntegrator = GetObject(Path & "\Evdavia.NET.Integration.SDK.dll", "Evdavia.NET.Integration.SDK.Integrator")
            ' A String compared with "" this way is true only when a library name has been set and
            ' is not empty, so an unset name falls through to the parameterless load.
            If mstrIntegratorDLL > "" Then
                'user must load specific
                objIntegrator.LoadLicenseIntegrationLibrary(mstrIntegratorDLL, mstrIntegratorClass)
            Else
                objIntegrator.LoadLicenseIntegrationLibrary()
            End If

        Catch ex As Exception
            ' ex.ToString is appended rather than ex.Message so the caller also gets the inner
            ' stack trace.
            Throw New Exception("Exception occurred in Evdavia.NET4.COM.Bridge.Integrator:" & Environment.NewLine & Environment.NewLine & ex.ToString)
        End Try


        If objIntegrator Is Nothing Then Throw New Exception("Integrator component not loaded")

        Return objIntegrator

    End Function
    Public Function ImportFile(ByVal Path As String, ByVal File As String) As Object

        Dim objImportFile As Object

        Try
            ' File is passed as the only constructor argument, so GetObject takes its
            ' argument-binding branch.
            objImportFile = GetObject(Path & "\Evdavia.NET.dll", "Evdavia.NET.ImportFile", New Object() {File})
        Catch ex As Exception
            Throw New Exception("Exception occurred in Evdavia.NET4.COM.Bridge4.ImportFile:" & Environment.NewLine & Environment.NewLine & ex.ToString)
        End Try

        If objImportFile Is Nothing Then Throw New Exception("ImportFile component not loaded")

        ' Each property is read late-bound and copied into a local ImportFileInfo, so callers get
        ' a snapshot instead of the loaded object. The argument order must match that
        ' constructor's parameter order.
        Return New Evdavia.NET4.COM.ImportFileInfo(objImportFile.Name, objImportFile.Checksum, objImportFile.Company, objImportFile.CreationDate, objImportFile.ExportLibVersion, objImportFile.OriginalConnection, objImportFile.OriginalConnectionType, objImportFile.ReportName, objImportFile.FilePath, objImportFile.ReportType, objImportFile.Revision, objImportFile.SourceContainer, objImportFile.SystemType, objImportFile.TemplateName, objImportFile.TemplateSize, objImportFile.TargetFolder, objImportFile.TargetConnection)

    End Function
    Public Function WhereAmI() As String

        ' This is the same folder that GetObject uses to resolve an assembly given as a bare file
        ' name.
        WhereAmI = My.Application.Info.DirectoryPath

    End Function
    ''' <summary>
    ''' Because this is the Default property, bridge(path) calls it. Unlike Integrator, no separator
    ''' is added, so Path must end with a backslash or be empty; an empty Path makes GetObject look
    ''' in the application folder.
    ''' </summary>
    Default Public ReadOnly Property MetabaseUpdates(ByVal Path As String)
        'depreciate
        Get

            Dim obj As Object
            Dim retobj As Object

            obj = GetObject(Path & "Evdavia.NET.Metabase.dll", "Evdavia.NET.Metabase.Updates")

            ' The All method is found through the interface looked up by name. If the object does
            ' not implement that interface, GetInterface returns Nothing and this call fails.
            retobj = obj.GetType.GetInterface("Evdavia.NET.Interfaces.Metabase.IMetabaseUpdateSet").InvokeMember("All", Reflection.BindingFlags.InvokeMethod, Nothing, obj, Nothing)


            MetabaseUpdates = retobj

        End Get
    End Property
    Public ReadOnly Property SQLPlanner(ByVal Path As String)

        Get

            ' Each Get creates a new SQLPlannerBridge that holds this Bridge and the Path, so the
            ' path is only used later when Execute runs.
            SQLPlanner = New Evdavia.NET4.COM.SQLPlannerBridge(Me, Path)


        End Get
    End Property
    Public Function ResourceStrings(ByVal DLLPath As String, ByVal FileName As String) As Object

        'old 10 source, reads strings from XML file
        Dim Args() As Object = New Object() {FileName}
        Dim obj As Object = GetObject(DLLPath & "Evdavia.NET.Globalization.dll", "Evdavia.NET.Globalization.Resources")
        ' The late-bound result is assigned straight to a two-dimensional String array, so the
        ' Strings method must return that shape.
        Dim arr(,) As String = obj.GetType.InvokeMember("Strings", Reflection.BindingFlags.InvokeMethod, Nothing, obj, Args)

        'clean up the marshal by ref object
        obj = Nothing
        Return arr

    End Function
    Public Function GetObject(ByVal Assembly As String, ByVal ClassID As String, Optional ByVal argstopass As Object() = Nothing) As Object
        ' This is a simlified version of the create object function that most folks know.


        Dim objAssembly As Reflection.Assembly
        Dim objfinal As Object
        Dim DLLLoc As String

        Try
            ' A name with no backslash is treated as a file in the application folder, so "X.dll"
            ' becomes that folder & "\X.dll". Any name that contains a backslash is used
            ' unchanged.
            If Assembly.Contains("\") = False Then
                DLLLoc = My.Application.Info.DirectoryPath & "\" & Assembly
            Else
                DLLLoc = Assembly
            End If

            If System.IO.File.Exists(DLLLoc) Then
                Try
                    objAssembly = Reflection.Assembly.LoadFrom(DLLLoc)
                Catch ex As Exception
                    Throw New Exception(String.Format("Could not load the assembly {0}. \n\l \n\l {1}", DLLLoc, ex.Message))
                End Try
                Try
                    If argstopass Is Nothing Then
                        ' With no arguments, the parameterless constructor is used and ClassID is
                        ' matched ignoring case.
                        objfinal = objAssembly.CreateInstance(ClassID, True)
                    Else
                        ' With arguments, the match on ClassID is case-sensitive and the default
                        ' binder picks the constructor whose parameters fit the argument types.
                        objfinal = objAssembly.CreateInstance(ClassID, False, Reflection.BindingFlags.CreateInstance, Nothing, argstopass, Nothing, Nothing)
                    End If

                    If objfinal Is Nothing Then Throw New Exception(String.Format("Failed to get an instance of the Class {0} from {1}", ClassID, DLLLoc))
                Catch ex As Exception
                    ' This also catches the Nothing check above, so that message ends up wrapped
                    ' inside this one.
                    Throw New Exception(String.Format("Coluld not load the Class {0} from the the assembly {1}. \n\l \n\l  {2}", ClassID, DLLLoc, ex.Message))

                End Try
            Else
                Throw New Exception(String.Format("The assembly {0} could not be found.", DLLLoc))
            End If

            objAssembly = Nothing
            If objfinal Is Nothing Then
                GetObject = Nothing
            Else
                Return objfinal
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' The Return value has already been evaluated before Finally runs, so clearing
            ' objfinal here does not change what the caller receives.
            objAssembly = Nothing
            objfinal = Nothing
        End Try

    End Function


End Class
Public Class SQLPlannerBridge

    Private objExec As Object
    Private mobjParent As Bridge
    Private mstrPath As String

    Sub New(ByRef Parent As Bridge, ByVal Path As String)
        '* called from SQLPLanner definition in the Bridge object above

        mobjParent = Parent
        mstrPath = Path


    End Sub
    Public Function Execute(ByVal ConnectionString As String, ByVal SQL As String, ByVal ODBCJoinStyle As Boolean, ByVal NumberOfLeftJoinsSupported As Long, ByVal KeepWorkerDBAlive As Boolean, ByVal WorkerDBTypeID As Long)
        Dim Args As Object()
        Try

            ' Only the second constructor argument depends on the type ID: False for 113 and True
            ' for every other ID.
            If WorkerDBTypeID = 113 Then    'SQLSERVER32
                Args = New Object() {ConnectionString, False}
                objExec = mobjParent.GetObject(mstrPath & "ALUNISQL.dll", "SQL_Planner.SQL_Execution.SQLExecuter", Args)
            Else
                Args = New Object() {ConnectionString, True}
                objExec = mobjParent.GetObject(mstrPath & "ALUNISQL.dll", "SQL_Planner.SQL_Execution.SQLExecuter", Args)
            End If
            ' These settings must be applied before Execute(SQL). Each call creates a new executer
            ' and replaces the one held in objExec.
            objExec.Interactive = True
            objExec.ReturnADODBRecordset = True
            objExec.KeepWorkerDBAlive = KeepWorkerDBAlive
            objExec.ODBCStyleJoin = ODBCJoinStyle
            objExec.NumberOfLeftJoinsSupported = NumberOfLeftJoinsSupported
            Return objExec.Execute(SQL)

        Catch ex As Exception
            'exception marshaling (failure by marshal by ref)
            'marshaled by ref error found rethrow exception
            Dim e2 As New Exception

            ' When the failure has an inner exception, that inner exception is rethrown so the
            ' caller sees the underlying error rather than the wrapper. Only one level is
            ' unwrapped.
            If CType(ex.InnerException, Exception) IsNot Nothing Then
                e2 = CType(ex.InnerException, Exception)
            Else
                e2 = CType(ex, Exception)
            End If
            Throw e2
        Finally
        End Try
       
    End Function

End Class
