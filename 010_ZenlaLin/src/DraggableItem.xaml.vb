Imports System.Windows.Controls

''' <summary>
''' A fixed 60 by 30 rounded rectangle; this class adds no behaviour.
''' </summary>
Public Class DraggableItem


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub


End Class
