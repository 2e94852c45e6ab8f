' Declares attached properties that can be set on any DependencyObject, holding two extra text
' contents, a colour tag, an original name and three Boolean flags. Each property pairs a shared
' registration field with static Get and Set methods named after the registered name, the pattern
' XAML uses to find attached properties. The string properties default to "" and the Boolean ones
' to False through their metadata.
Imports System
Imports System.Windows
Public Class ToggleButtonExtra
    ''' <summary>
    ''' Because the metadata default is "", reading ContentThree from an element where it was never
    ''' set gives "" rather than Nothing.
    ''' </summary>
    Public Shared ReadOnly ContentThreeProperty As DependencyProperty = DependencyProperty.RegisterAttached("ContentThree", GetType(String), GetType(ToggleButtonExtra), New FrameworkPropertyMetadata(""))
    Public Shared Function GetContentThree(d As DependencyObject) As String
        Return d.GetValue(ContentThreeProperty).ToString()
    End Function
    Public Shared Sub SetContentThree(d As DependencyObject, value As String)
        d.SetValue(ContentThreeProperty, value)
    End Sub
    ''' <summary>
    ''' Same pattern and "" default as ContentThree.
    ''' </summary>
    Public Shared ReadOnly ContentTwoProperty As DependencyProperty = DependencyProperty.RegisterAttached("ContentTwo", GetType(String), GetType(ToggleButtonExtra), New FrameworkPropertyMetadata(""))
    Public Shared Function GetContentTwo(d As DependencyObject) As String
        Return d.GetValue(ContentTwoProperty).ToString()
    End Function
    Public Shared Sub SetContentTwo(d As DependencyObject, value As String)
        d.SetValue(ContentTwoProperty, value)
    End Sub
    Public Shared ReadOnly ColourTagProperty As DependencyProperty = DependencyProperty.RegisterAttached("ColourTag", GetType(String), GetType(ToggleButtonExtra), New FrameworkPropertyMetadata(""))
    Public Shared Function GetColourTag(d As DependencyObject) As String
        Return d.GetValue(ColourTagProperty).ToString()
    End Function
    Public Shared Sub SetColourTag(d As DependencyObject, value As String)
        d.SetValue(ColourTagProperty, value)
    End Sub

    Public Shared ReadOnly SwitchSignProperty As DependencyProperty = DependencyProperty.RegisterAttached("SwitchSign", GetType(Boolean), GetType(ToggleButtonExtra), New FrameworkPropertyMetadata(False))
    Public Shared Function GetSwitchSign(d As DependencyObject) As Boolean
        ' The getter turns the stored Boolean into text and parses it back with CBool, so True
        ' becomes "True" and then True again.
        Return CBool(d.GetValue(SwitchSignProperty).ToString())
    End Function
    Public Shared Sub SetSwitchSign(d As DependencyObject, value As Boolean)
        ' Stores the Boolean boxed, which is what the getter's ToString and CBool step reads back.
        d.SetValue(SwitchSignProperty, value)
    End Sub

    Public Shared ReadOnly OriginalNameProperty As DependencyProperty = DependencyProperty.RegisterAttached("OriginalName", GetType(String), GetType(ToggleButtonExtra), New FrameworkPropertyMetadata(""))
    Public Shared Function GetOriginalName(d As DependencyObject) As String
        Return d.GetValue(OriginalNameProperty).ToString()
    End Function
    Public Shared Sub SetOriginalName(d As DependencyObject, value As String)
        d.SetValue(OriginalNameProperty, value)
    End Sub

    ''' <summary>
    ''' Same pattern as SwitchSign. IsPercentage and IsVariance are separate flags, and nothing here
    ''' stops both from being True.
    ''' </summary>
    Public Shared ReadOnly IsPercentageProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsPercentage", GetType(Boolean), GetType(ToggleButtonExtra), New FrameworkPropertyMetadata(False))
    Public Shared Function GetIsPercentage(d As DependencyObject) As Boolean
        Return CBool(d.GetValue(IsPercentageProperty).ToString())
    End Function
    Public Shared Sub SetIsPercentage(d As DependencyObject, value As Boolean)
        d.SetValue(IsPercentageProperty, value)
    End Sub

    Public Shared ReadOnly IsVarianceProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsVariance", GetType(Boolean), GetType(ToggleButtonExtra), New FrameworkPropertyMetadata(False))
    Public Shared Function GetIsVariance(d As DependencyObject) As Boolean
        Return CBool(d.GetValue(IsVarianceProperty).ToString())
    End Function
    Public Shared Sub SetIsVariance(d As DependencyObject, value As Boolean)
        d.SetValue(IsVarianceProperty, value)
    End Sub
End Class
