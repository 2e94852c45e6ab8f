' Wraps the range-picking form for a workbook and passes its outcome to callers through this
' class's own events. UserSelectRange creates and shows the form, and the handlers below catch the
' form's SelectionMade and UserCancelled events and raise them again. A flag records that a
' selection has arrived, so a cancel that comes afterwards is not passed on. ReleaseForm, also
' reached through Dispose, disposes the form.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

Public Class RangeSelector
    Implements IDisposable
    Private WithEvents frmSelector As frmRangeSelector
    Public Event SelectionMade(ByVal SheetName As String, ByVal RangeName As String, ByVal RangeFriendlyName As String)
    Public Event UserCancelled()

    Private blnSelectionMade As Boolean

    Public Declare Function SetParent Lib "User32.dll" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer

    ''' <summary>
    ''' Nothing is returned here; the result arrives later through SelectionMade or UserCancelled.
    ''' </summary>
    Public Sub UserSelectRange(ByRef TheBook As Excel.Workbook)

        frmSelector = New frmRangeSelector(TheBook)
        ' A pick gives the address of its top-left cell.
        frmSelector.SelectRangeType = eRangeSelectType.eCell

        Try
        Catch ex As Exception
            MessageBox.Show("Could not put control into Excel")
        End Try

        frmSelector.Show()

    End Sub

    Private Sub frmSelector_SelectionMade(ByVal SheetName As String, ByVal RangeName As String, ByVal RangeFriendlyName As String) Handles frmSelector.SelectionMade

        ' This is set before the event is raised again, so any cancel the form sends afterwards is
        ' ignored.
        blnSelectionMade = True

        ' Lets pending window messages be handled before subscribers run.
        Application.DoEvents()

        RaiseEvent SelectionMade(SheetName, RangeName, RangeFriendlyName)

    End Sub

    Private Sub frmSelector_UserCancelled() Handles frmSelector.UserCancelled

        ' The flag is never cleared, so after one selection this instance raises no further
        ' cancels.
        If blnSelectionMade = False Then
            RaiseEvent UserCancelled()
        End If


    End Sub

    Public Sub ReleaseForm()
        ' Calling again does nothing once the reference has been cleared.
        If Not frmSelector Is Nothing Then
            frmSelector.Dispose()
            frmSelector = Nothing
        End If
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only Dispose(True) releases the form, but the flag is set either way.
        If Not Me.disposedValue Then
            If disposing Then
                ReleaseForm()
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
