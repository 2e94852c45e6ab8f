''' <summary>
''' Holds shared references for an Excel add-in: the ThisAddIn instance, the application factory,
''' and a ribbon collection built from that factory. ThisAddIn and Factory can each be assigned only
''' once, and Ribbons is created from the factory the first time it is read.
''' </summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend NotInheritable Class Globals

    Private Shared _ThisAddIn As Global.ZenlaLin.ThisAddIn

    Private Shared _factory As Global.Microsoft.Office.Tools.Excel.ApplicationFactory

    Private Shared _ThisRibbonCollection As Global.ZenlaLin.ThisRibbonCollection

    ''' <summary>
    ''' With the constructor private, only the shared members can be used.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    Friend Shared Property ThisAddIn() As Global.ZenlaLin.ThisAddIn
        Get
            Return _ThisAddIn
        End Get
        Set(value As Global.ZenlaLin.ThisAddIn)
            ' A second assignment throws NotSupportedException, even when the same object is
            ' passed again.
            If (_ThisAddIn Is Nothing) Then
                _ThisAddIn = value
            Else
                Throw New System.NotSupportedException()
            End If
        End Set
    End Property

    Friend Shared Property Factory() As Global.Microsoft.Office.Tools.Excel.ApplicationFactory
        Get
            Return _factory
        End Get
        Set(value As Global.Microsoft.Office.Tools.Excel.ApplicationFactory)
            If (_factory Is Nothing) Then
                _factory = value
            Else
                Throw New System.NotSupportedException()
            End If
        End Set
    End Property

    Friend Shared ReadOnly Property Ribbons() As Global.ZenlaLin.ThisRibbonCollection
        Get
            ' Factory must be set before Ribbons is first read, because the collection is built
            ' from _factory.GetRibbonFactory() and a Nothing factory would throw. Later reads
            ' return the same collection.
            If (_ThisRibbonCollection Is Nothing) Then
                _ThisRibbonCollection = New Global.ZenlaLin.ThisRibbonCollection(_factory.GetRibbonFactory())
            End If
            Return _ThisRibbonCollection
        End Get
    End Property
End Class
