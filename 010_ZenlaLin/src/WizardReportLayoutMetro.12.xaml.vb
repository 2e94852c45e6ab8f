Imports System.Windows.Controls

Partial Public Class WizardReportLayoutMetro
    Inherits UserControl

    Public Delegate Sub BringFormToFrontEventHandler()

    Public Delegate Sub TheDelegate()

    Private Enum gridSelect_SelectionTypes
        ''' <summary>
        ''' Starting at 1 leaves 0 unused, so an unassigned variable matches no member; RowSets is 2
        ''' and GroupByFields is 3.
        ''' </summary>
        OthersMaybeTheseAreColumns = 1
        RowSets
        GroupByFields
        ''' <summary>The data filter's field is picked from the same field list.</summary>
        DataFilter = OthersMaybeTheseAreColumns
    End Enum

#Region "ContextButtons & Delegates"

    Private Enum eContextButton
        Grouping
        Quarters
        GroupingCustom
        QuartersCustom
    End Enum

#End Region ' ContextButtons & Delegates

End Class
