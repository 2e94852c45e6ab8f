Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports ALXLBIRNDR.RDRDACInterface
Imports ALXLBISDK.EvdaviaData
Imports System.Security.Permissions
Imports System.ComponentModel
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation
Imports Evdavia.NET.WpfUi.Publishing
Imports Microsoft.Win32

Partial Public Class WizardReportLayout
    Inherits UserControl
    Implements iMenuChild
    Public Sub InitializeComponent()
        If (_contentLoaded) Then Return
        _contentLoaded = True
        Dim resourceLocater As New System.Uri("/ZenlaLin;component/wizardreportlayout.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
End Class
