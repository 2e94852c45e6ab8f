Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Module modExcelProcs

    ''' <summary>
    ''' FindWindowA matches on window class and title and returns 0 when no window matches.
    ''' </summary>
    Private Declare Function FindWindow Lib "User32.dll" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer

    Public Declare Function SetParent Lib "User32.dll" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer


    #Region "Form Position flags"
    ''' <summary>
    ''' These values go in the hWndInsertAfter argument of SetWindowPos, converted to IntPtr.
    ''' Negative values select the topmost behaviour.
    ''' </summary>
    Public Enum SpecialWindowHandles
        HWND_TOP = 0
        HWND_BOTTOM = 1
        HWND_TOPMOST = -1
        HWND_NOTOPMOST = -2
    End Enum

    ''' <summary>
    ''' Flags are combined with Or. Some names share one bit: SWP_DRAWFRAME and SWP_FRAMECHANGED are
    ''' both &amp;H20, and SWP_NOOWNERZORDER and SWP_NOREPOSITION are both &amp;H200.
    ''' </summary>
    <Flags()> _
        Public Enum SetWindowPosFlags As UInteger
        SWP_ASYNCWINDOWPOS = &H4000
        SWP_DEFERERASE = &H2000
        SWP_DRAWFRAME = &H20
        SWP_FRAMECHANGED = &H20
        SWP_HIDEWINDOW = &H80
        SWP_NOACTIVATE = &H10
        SWP_NOCOPYBITS = &H100
        SWP_NOMOVE = &H2
        SWP_NOOWNERZORDER = &H200
        SWP_NOREDRAW = &H8
        SWP_NOREPOSITION = &H200
        SWP_NOSENDCHANGING = &H400
        SWP_NOSIZE = &H1
        SWP_NOZORDER = &H4
        SWP_SHOWWINDOW = &H40
    End Enum


    ''' <summary>
    ''' Returns False when the window could not be moved.
    ''' </summary>
    Declare Function SetWindowPos Lib "user32.dll" _
         (ByVal hWnd As IntPtr, _
        ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, _
        ByVal Y As Integer, ByVal cx As Integer, _
        ByVal cy As Integer, ByVal uFlags As  SetWindowPosFlags _
         ) As Boolean

#End Region

    '''*******************************************************************************
    ''' <summary>
    '''     Takes a range and an equivalent range type (xlColumn, xlRow, xlBlock etc
    '''     And returns the typed range.  For example if xlColumn is passed, then the
    '''     entire column (that is contanins the range) is returned as a range
    ''' </summary>
    ''' <param name="Source">Range to get fundamental range from</param>
    ''' <param name="eRangeType">flag indicating what type of range to return</param>
    ''' <returns>Range</returns>
    ''' <remarks></remarks>
    '''*******************************************************************************
    Public Function GetTypedRange(ByVal Source As Excel.Range, ByVal eRangeType As eRangeSelectType) As Excel.Range

        '-- If it's a block, leave it as is
        If eRangeType = eRangeSelectType.eBlock Then

            GetTypedRange = Source

            '-- If it's a cell, return the first cell of the Source Range
        ElseIf eRangeType = eRangeSelectType.eCell Then

            ' Only the top-left cell of the range is kept.
            GetTypedRange = Source.Cells(1, 1)

            '-- If it's a column, return the entire column that Source Range encloses
        ElseIf eRangeType = eRangeSelectType.eColumn Then

            ' Only the first column of a multi-column range is used.
            GetTypedRange = Source.Columns(1).EntireColumn

            '-- If it's a row, return the entire row that Source Range encloses
        ElseIf eRangeType = eRangeSelectType.eRow Then

            ' Only the first row of a multi-row range is used.
            GetTypedRange = Source.Rows(1).EntireRow

        End If


    End Function



    ''' <summary>
    ''' ReturnFriendlyName is converted to Boolean, so it must hold text such as "True" or "False".
    ''' If eRangeType matches no branch, the function returns Nothing.
    ''' </summary>
    Public Function GetTypedRangeAddress(ByVal Source As Excel.Range, ByVal eRangeType As eRangeSelectType _
                                         , ByVal ReturnFriendlyName As String) As String

        '-- If it's a block, leave it as is
        If eRangeType = eRangeSelectType.eBlock Then

            '-- Standard address
            Return (Source.Address)


            '-- If it's a cell, return the address of the first cell of the Source Range
        ElseIf eRangeType = eRangeSelectType.eCell Then

            Return (Source.Cells(1, 1).Address)

            '-- If it's a column, return the entire column that Source Range encloses
        ElseIf eRangeType = eRangeSelectType.eColumn Then

            Dim strName As String = (Source.Columns(1).EntireColumn.Address)

            '-- Return friendly address
            If ReturnFriendlyName Then

                ' Keeps the part before the colon and then drops the dollar signs. For example,
                ' "$C:$C" becomes "$C" and then "C".
                strName = Left(strName, InStr(strName, ":") - 1)
                strName = Replace(strName, "$", "")

                Return (strName)

            Else

                '-- Just return the address
                Return (strName)

            End If

            '-- If it's a row, return the entire row that Source Range encloses
        ElseIf eRangeType = eRangeSelectType.eRow Then


            '-- Return friendly address
            If ReturnFriendlyName Then

                ' Returns the row number as text. For example, row 5 gives "5".
                Return (Source.Rows(1).EntireRow.Row)

            Else

                '-- Just return the address
                Return (Source.Rows(1).EntireRow.Address)

            End If


        End If


    End Function


    '''*******************************************************************************
    ''' <summary>
    '''     Puts the selection form into an Excel workbook
    ''' </summary>
    ''' <param name="HWND">Handle (hWnd) of the form to put into Excel</param>
    ''' <param name="ExelBook">Book to put the form into</param>
    ''' <remarks></remarks>
    '''*******************************************************************************
    Public Sub PutFormIntoExcel(ByVal HWND As Integer, ByRef ExelBook As Excel.Workbook)
        If ExelBook Is Nothing = False Then

            Dim HWndParent As Integer
            With ExelBook.Application
                ' Looks for Excel's main window by its class and by the application's current
                ' caption. If several windows share that caption, the first one found is used.
                HWndParent = FindWindow("XLMAIN", .Caption)
            End With

            ' Makes the form a child of the Excel window so it stays inside Excel. If FindWindow
            ' returned 0, the desktop becomes the parent.
            SetParent(HWND, HWndParent)

        Else
            MsgBox(GetResValue(MSGBOX_BOOKNOTSET_MSG, "Book not set"))
        End If


    End Sub

    '''*******************************************************************************
    ''' <summary>
    '''     Centralises a form in an Excel application
    ''' </summary>
    ''' <param name="frm">Form to centre</param>
    ''' <param name="app">Application (Excel) to centre form in</param>
    ''' <remarks></remarks>
    '''*******************************************************************************
    Public Sub CentraliseForm(ByVal frm As Form, ByVal app As Excel.Application)

        With frm
            ' Puts the middle of the form on the middle of Excel. For example, Left 0, Width 1000
            ' and form width 300 give 0 + 500 - 150 = 350.
            .Left = CInt(app.Left + (0.5 * app.Width) - (0.5 * .Width))
            .Top = CInt(app.Top + (0.5 * app.Height) - (0.5 * .Height))
            ' The form is shown only after it has been placed, so it first appears in its final
            ' position.
            .Show()
        End With

    End Sub

End Module
