Public Class WhatIfPane
    ''' <summary>
    ''' Name of the workbook this pane belongs to; this class only stores it.
    ''' </summary>
    Private _associatedWorkBookName As String

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Property AssociatedWorkBookName As String
        Get
            Return _associatedWorkBookName
        End Get
        Set(value As String)
            _associatedWorkBookName = value
        End Set
    End Property
End Class
