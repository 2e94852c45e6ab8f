' Declares part of a WPF user control that implements iMenuChild, with two parameterless delegate
' types and a private four-member enum.
Imports System.Windows.Controls

Partial Public Class WizardReportLayout
    Inherits UserControl
    Implements iMenuChild

    Public Delegate Sub BringFormToFrontEventHandler()

    Private Enum eContextButton
        Grouping
        Quarters
        GroupingCustom
        QuartersCustom
    End Enum

    Public Delegate Sub TheDelegate()

End Class
