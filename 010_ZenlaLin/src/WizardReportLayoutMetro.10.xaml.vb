' Loads this user control's XAML markup from its packaged component resource, at most once per
' instance, through InitializeComponent.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports Evdavia.NET.Engine
Imports Evdavia.NET.Integration.Excel
Imports Evdavia.NET.Integration.Interfaces

Partial Public Class WizardReportLayoutMetro
    Inherits System.Windows.Controls.UserControl
    Implements iMenuChild

    ''' <summary>
    ''' Set on the first InitializeComponent call so that later calls return early and do not load
    ''' the markup again.
    ''' </summary>
    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As New System.Uri("/ZenlaLin;component/wizardreportlayoutmetro.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

End Class
