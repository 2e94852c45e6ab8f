Imports System.Reflection
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Policy
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging

''' <summary>
''' Inherits MarshalByRefObject so that an instance created in another application domain is used
''' through a proxy, as GetNewAppDomainInstance does.
''' </summary>
<Serializable()> _
Public Class ExcelOpenXML
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Acts as a factory method for an instance of the Workbook class
    ''' </summary>
    Public Function OpenWorkbook(ByVal fileName As String) As Workbook
        Return New Workbook(fileName)
    End Function

    ''' <summary>
    ''' Examines the template and returns the proper file extension to use when creating a new Excel
    ''' workbook based on the template (we don't want to combine std and macro content together in 1 file)
    ''' </summary>
    ''' <param name="templateFileName">Name of the template. [Path+Name.Extension]</param>
    Public Function GetWorkbookExtensionFromTemplate(ByVal templateFileName As String) As String
        Dim tempOXMLDoc As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument
        Dim tmpDocType As SpreadsheetDocumentType
        Dim macroEnabled As Boolean = False

        ' Opened read-only and closed at once, since only the document type is needed.
        tempOXMLDoc = Packaging.SpreadsheetDocument.Open(templateFileName, False)
        tmpDocType = tempOXMLDoc.DocumentType
        tempOXMLDoc.Close()
        tempOXMLDoc = Nothing

        ' Only a macro-enabled template gives "xlsm". Every other type, including a macro-enabled
        ' workbook, gives "xlsx". The extension is returned without a leading dot.
        If tmpDocType = SpreadsheetDocumentType.MacroEnabledTemplate Then
            Return "xlsm"
        Else
            Return "xlsx"
        End If

    End Function


    ''' <summary>
    ''' This routine makes a new workbook based on a specified template, using the specified full path accompanied by the
    ''' correct file extension for the template.
    ''' </summary>
    ''' <param name="templateFileName">The template for the new workbook. [Path and Name.Extension]</param>
    ''' <param name="workbookFileNameMinusExtension">The name of the new workbook to create [Path and Name.] Note:
    ''' the Name AND PATH should NOT have any file extension as the code appends the file extension, determined by the template</param>
    Public Function MakeWorkbookFromTemplate(ByVal templateFileName As String, ByVal workbookFileNameMinusExtension As String) As String

        Dim tempOXMLDoc As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument
        Dim myTmpType As SpreadsheetDocumentType
        Dim macroEnabled As Boolean = False
        Dim newWorkbookName As String = ""

        tempOXMLDoc = Packaging.SpreadsheetDocument.Open(templateFileName, False)
        myTmpType = tempOXMLDoc.DocumentType
        tempOXMLDoc.Close()

        ' Each template type maps to its workbook type so the content type matches the extension
        ' appended below. For example, a macro-enabled template with target "C:\out\Report"
        ' becomes "C:\out\Report.xlsm".
        If myTmpType = SpreadsheetDocumentType.MacroEnabledTemplate Then
            myTmpType = SpreadsheetDocumentType.MacroEnabledWorkbook
            newWorkbookName = ".xlsm"
        Else
            myTmpType = SpreadsheetDocumentType.Workbook
            newWorkbookName = ".xlsx"
        End If

        newWorkbookName = workbookFileNameMinusExtension + newWorkbookName

        ' File.Copy without overwrite throws if the target file already exists. The template
        ' itself is only ever opened read-only.
        System.IO.File.Copy(templateFileName, newWorkbookName)
        ' Clears attributes such as read-only that were copied from the template, since they would
        ' stop the copy from being opened for writing below.
        System.IO.File.SetAttributes(newWorkbookName, IO.FileAttributes.Normal)

        Dim workbookDoc As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument = Packaging.SpreadsheetDocument.Open(newWorkbookName, True)
        ' Until this change the copy still carries the template's content type.
        workbookDoc.ChangeDocumentType(myTmpType)
        workbookDoc.Close()
        Return newWorkbookName

    End Function

    Public Sub CheckStorageLimit()
        Dim mypermission As New IsolatedStorageFilePermission(PermissionState.None)
        mypermission.UserQuota = mypermission.UserQuota * 20
        mypermission.Demand()
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization Or System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function ChangeWorkbookType(ByVal workbookFileName As String, ByVal workbookType As SpreadsheetDocumentType) As String
        Dim newFileName As String = ""
        ' Drops everything from the last dot onward, so "C:\a\Book.xlsx" gives "C:\a\Book". A name
        ' with no dot gives position 0, and Mid with a length of -1 throws.
        Dim appendPosition As Integer = InStrRev(workbookFileName, ".")
        newFileName = Mid(workbookFileName, 1, appendPosition - 1)

        Dim oxmlDoc As SpreadsheetDocument = Packaging.SpreadsheetDocument.Open(workbookFileName, True)
        ' The content type is changed before the rename, so if the rename fails, the file keeps
        ' its new type under its old name.
        oxmlDoc.ChangeDocumentType(workbookType)
        oxmlDoc.Close()

        ' Any type not listed here appends no extension.
        Select Case workbookType
            Case SpreadsheetDocumentType.MacroEnabledTemplate
                newFileName &= ".xltm"
            Case SpreadsheetDocumentType.MacroEnabledWorkbook
                newFileName &= ".xlsm"
            Case SpreadsheetDocumentType.Template
                newFileName &= ".xltx"
            Case SpreadsheetDocumentType.Workbook
                newFileName &= ".xlsx"
        End Select

        If Not String.Equals(workbookFileName, newFileName, StringComparison.OrdinalIgnoreCase) Then
            Rename(workbookFileName, newFileName)
        End If


        Return newFileName
    End Function

    Public Function GetNewAppDomainInstance() As ExcelOpenXML

        Dim aSetup As New AppDomainSetup()
        ' The new domain probes the same base directory, so it can load this assembly.
        aSetup.ApplicationBase = System.AppDomain.CurrentDomain.BaseDirectory.ToString()

        ' Establish that the current application is a full trust,
        ' so that full trust security is not being lost.
        Dim zone As SecurityZone = SecurityZone.MyComputer
        Dim strongName As String = [Assembly].GetExecutingAssembly().FullName

        Dim anEvidence As Evidence = AppDomain.CurrentDomain.Evidence
        Dim parentAppEvidence As New Evidence()
        'need to add the FullName of the running assembly since we are going to instantiate an instance OF IT in the new AD
        Dim anAppEvidence As New Evidence(anEvidence)
        ' The evidence is copied from the current domain, then this assembly's full name and the
        ' MyComputer zone are added.
        anAppEvidence.AddAssembly(strongName)
        anAppEvidence.AddHost(New Zone(zone))

        Dim newAppDomain As AppDomain = System.AppDomain.CreateDomain("MIMEBEXAppDomain", anAppEvidence, aSetup)

        mlstAppDomains.Add(newAppDomain)
        'Now that we have the new appdomain ready, create an instance of this class in it
        Dim newObject As ExcelOpenXML = CType(newAppDomain.CreateInstanceAndUnwrap(strongName, "MIMEBEX.ExcelOpenXML"), ExcelOpenXML)
        Return newObject

    End Function

    ''' <summary>The domains that GetNewAppDomainInstance made; Close unloads them.</summary>
    Private ReadOnly mlstAppDomains As New List(Of AppDomain)

    Public Sub Close()
        For Each ad As AppDomain In mlstAppDomains
            AppDomain.Unload(ad)
        Next
        mlstAppDomains.Clear()
        ' Forces a collection and waits for pending finalizers, so unreachable objects awaiting
        ' finalization are finalized before Close returns.
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

End Class
