' Holds a row bound to a data link, either a rule or an attribute, with an option to switch its
' sign.
Option Explicit On

Public Class RowSetDataRow
    Inherits RowSetRowBase

    Public Sub New(text As String, dataLink As String,
                   dataLinkType As DataLinkTypes,
                   dataLinkTypeName As String)

        MyBase.New()
        Me.Text = text
        Me.DataLink = dataLink
        Me.DataLinkType = dataLinkType
        Me.DataLinkTypeName = dataLinkTypeName
    End Sub

    Public Property Text As String
    ''' <summary>
    ''' The values 1 and 2 are written to XML as DataLinkType, so changing them would change how
    ''' saved rows load.
    ''' </summary>
    Public Enum DataLinkTypes
        rule = 1
        attribute = 2
    End Enum
    Public Property DataLinkType As DataLinkTypes
    Public Property DataLinkTypeName As String
    Public Property DataLink As String
    Public Property SwitchSign As Boolean

End Class
