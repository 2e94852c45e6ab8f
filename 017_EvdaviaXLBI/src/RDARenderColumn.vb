''' <summary>
''' One column of the rendered sheet (see RDARenderColumns): what it shows, where, and the formula
''' text (ValueCalc, R1C1 style once rendered) of its measure or calc cells.
''' </summary>
Public Class RDARenderColumn
    Public Enum Type
        Dimension
        Measure
        Calc
        Spacer
        StaticValue
    End Enum

    Public Property ColType As Type
    Public Property ColumnNumber As Long
    Public Property ColumnName As String
    ''' <summary>The column set column the report column names, or Nothing.</summary>
    Public Property NativeColumnSetColumn As ColumnBase
    Public Property Hidden As Boolean
    ''' <summary>-1 leaves the width to the renderer, 0 hides the column.</summary>
    Public Property Width As Double = -1
    ''' <summary>"_n" for the n-th horizontal group, "" without horizontal grouping.</summary>
    Public Property GroupSuffix As String = ""
    Public Property GroupData As String
    Public Property GroupDisplayData As String
    Public Property CustomNumberFormat As String
    Public Property Subtotalled As Boolean
    Public Property ValueCalc As String
    ''' <summary>The value a StaticValue column fills down.</summary>
    Public Property Value As Object
End Class
