' Supplies WPF binding converters that turn bound values into brushes, opacities, text, string
' collections, visibility and widths. The two gradient converters map a tag string through a
' Select Case to a System.Drawing base colour, use WinForms ControlPaint to derive lighter and
' darker shades, copy them channel by channel into WPF colours, and build a vertical
' LinearGradientBrush from them. Both consult IsEvo for the DataItem and CalcItem tags, so those
' two tags can resolve to different colours depending on its result. No converter keeps state
' between calls, and several ConvertBack methods hand the value back unchanged rather than
' reversing the conversion.
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls


Namespace Evdavia.ValueConverters


    ''' <summary>
    ''' Produces the stronger gradient: the tag's colour fades in from a much lighter shade near the
    ''' top and holds solid over the lower part, while unrecognised tags give a plain white-to-black
    ''' gradient.
    ''' </summary>
    Public Class cGradientFromTag
        Implements IValueConverter

        ''' <summary>
        ''' The bound value is passed where a String is expected, so it goes through Visual Basic's
        ''' implicit conversion; a Nothing value matches none of the tag cases and lands in Case
        ''' Else.
        ''' </summary>
        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

            Return GetCleverBrushFromTag(value)
        End Function

        ''' <summary>
        ''' Maps a fixed tag set to white-to-colour brushes at a 90 degree angle, so white is at the
        ''' top and the named colour at the bottom; BalSheetTag and Red give the same brush, and
        ''' anything else gives white-to-black.
        ''' </summary>
        Private Function GetBrushFromTag(ByVal Tag As String) As LinearGradientBrush

            Select Case Tag
                Case "BalSheetTag"
                    Return New LinearGradientBrush(System.Windows.Media.Colors.White, Colors.Red, 90)
                Case "IncStateTag"
                    Return New LinearGradientBrush(System.Windows.Media.Colors.White, Colors.Green, 90)
                Case "Orange"
                    Return New LinearGradientBrush(System.Windows.Media.Colors.White, Colors.Orange, 90)
                Case "Green"
                    Return New LinearGradientBrush(System.Windows.Media.Colors.White, Colors.LimeGreen, 90)
                Case "Red"
                    Return New LinearGradientBrush(System.Windows.Media.Colors.White, Colors.Red, 90)
                Case "Purple"
                    Return New LinearGradientBrush(System.Windows.Media.Colors.White, Colors.Magenta, 90)
                Case "Yellow"
                    Return New LinearGradientBrush(System.Windows.Media.Colors.White, Colors.Yellow, 90)
                Case "Turq"
                    Return New LinearGradientBrush(System.Windows.Media.Colors.White, Colors.Turquoise, 90)
                Case Else
                    Return New LinearGradientBrush(Colors.White, Colors.Black, 90)


            End Select

        End Function

        ''' <summary>
        ''' Only DataItem and CalcItem depend on IsEvo; every other listed tag picks one fixed
        ''' colour, and Red maps to Tomato here rather than pure red.
        ''' </summary>
        Private Function GetCleverBrushFromTag(ByVal Tag As String) As LinearGradientBrush

            Select Case Tag
                Case "DataItem"
                    If IsEvo() Then
                        Return GetLinearGradientFromColor(System.Drawing.Color.Chocolate)
                    Else
                        Return GetLinearGradientFromColor(System.Drawing.Color.LightBlue)
                    End If

                Case "CalcItem"
                    If IsEvo() Then
                        Return GetLinearGradientFromColor(System.Drawing.Color.Orange)

                    Else
                        Return GetLinearGradientFromColor(System.Drawing.Color.RoyalBlue)
                    End If

                Case "LYellow"
                    Return GetLinearGradientFromColor(System.Drawing.Color.LightYellow)
                Case "LBlue"
                    Return GetLinearGradientFromColor(System.Drawing.Color.LightBlue)
                Case "Orange"
                    Return GetLinearGradientFromColor(System.Drawing.Color.Orange)

                Case "Green"
                    Return GetLinearGradientFromColor(System.Drawing.Color.LimeGreen)
                Case "Red"
                    Return GetLinearGradientFromColor(System.Drawing.Color.Tomato)
                Case "Purple"
                    Return GetLinearGradientFromColor(System.Drawing.Color.Magenta)
                Case "Yellow"
                    Return GetLinearGradientFromColor(System.Drawing.Color.Yellow)
                Case "Turq"
                    Return GetLinearGradientFromColor(System.Drawing.Color.Turquoise)
                Case Else
                    ' The fallback bypasses the shading helper, so an unknown tag gets a
                    ' white-to-black look instead of a tinted one.
                    Return New LinearGradientBrush(Colors.White, Colors.Black, 90)

            End Select

        End Function

        Private Function GetLinearGradientFromColor(ByVal Color As System.Drawing.Color) As LinearGradientBrush
            Dim BaseColor, LightColor, DarkColor, DarkDarkColor As System.Drawing.Color
            BaseColor = Color

            ' LightLight is taken from the original colour before BaseColor is overwritten by
            ' Light on the next line, so the order of these two lines matters; Dark and DarkDark
            ' read the untouched parameter.
            LightColor = System.Windows.Forms.ControlPaint.LightLight(BaseColor)
            BaseColor = System.Windows.Forms.ControlPaint.Light(BaseColor)
            DarkColor = System.Windows.Forms.ControlPaint.Dark(Color)
            DarkDarkColor = System.Windows.Forms.ControlPaint.DarkDark(Color)

            ' System.Drawing and System.Windows.Media colours are separate types, so each shade is
            ' rebuilt from its A, R, G and B bytes.
            Dim bsc_TopColor As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(LightColor.A, LightColor.R, LightColor.G, LightColor.B)
            Dim bsc_BaseColor As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(BaseColor.A, BaseColor.R, BaseColor.G, BaseColor.B)

            Dim bsc_BottomColor As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(Color.A, Color.R, Color.G, Color.B)
            Dim bsc_2ndBottomColor As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(DarkColor.A, DarkColor.R, DarkColor.G, DarkColor.B)
            Dim bsc_3rdBottomColor As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(DarkDarkColor.A, DarkDarkColor.R, DarkDarkColor.G, DarkDarkColor.B)

            Dim colBackGradientTop As System.Windows.Media.Color = Colors.White
            Dim colBackGradientMiddleTop As System.Windows.Media.Color = bsc_TopColor
            Dim colBackGradientCenter As System.Windows.Media.Color = bsc_BottomColor
            Dim colBackGradientBottom As System.Windows.Media.Color = bsc_2ndBottomColor

            ' The brush gets two stops: the very light shade at offset 0 and the tag colour itself
            ' at offset 0.5.
            Dim tmpFirstGradientStop As GradientStop = New GradientStop(colBackGradientMiddleTop, 0)
            Dim tmpSecondGradientStop As GradientStop = New GradientStop(colBackGradientCenter, 0.5)

            Dim colGradentStops As New GradientStopCollection()
            colGradentStops.Add(tmpFirstGradientStop)
            colGradentStops.Add(tmpSecondGradientStop)

            ' The axis runs from y=-0.1 to y=1.25, so an offset o lands at y = -0.1 + 1.35·o:
            ' offset 0 sits just above the element and offset 0.5 at y=0.575. Past the last stop
            ' the brush pads with that stop's colour, so roughly the lower 42 percent of the
            ' element is solid tag colour.
            Return New LinearGradientBrush(colGradentStops, New System.Windows.Point(0.5, -0.1), New System.Windows.Point(0.5, 1.25))

        End Function

        ''' <summary>
        ''' Returns flat brushes for the same tag set as GetBrushFromTag, using the pure colour that
        ''' method fades to, with black for unknown tags.
        ''' </summary>
        Private Function GetColourBrushFromTag(ByVal Tag As String) As SolidColorBrush

            Select Case Tag
                Case "BalSheetTag"
                    Return New SolidColorBrush(Colors.Red)
                Case "IncStateTag"
                    Return New SolidColorBrush(Colors.Green)
                Case "Orange"
                    Return New SolidColorBrush(Colors.Orange)
                Case "Green"
                    Return New SolidColorBrush(Colors.LimeGreen)
                Case "Red"
                    Return New SolidColorBrush(Colors.Red)
                Case "Purple"
                    Return New SolidColorBrush(Colors.Magenta)
                Case "Yellow"
                    Return New SolidColorBrush(Colors.Yellow)
                Case "Turq"
                    Return New SolidColorBrush(Colors.Turquoise)
                Case Else
                    Return New SolidColorBrush(Colors.Black)

            End Select

        End Function

        ''' <summary>
        ''' Returns the brush as it came; no tag is recovered from it.
        ''' </summary>
        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return value
        End Function
    End Class

    ''' <summary>
    ''' Produces a paler variant: white at the top, easing into the Light shade by the middle and
    ''' toward the tag colour near the bottom; unknown tags get shades of white instead of black.
    ''' </summary>
    Public Class cLightGradientFromTag
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

            Return GetCleverBrushFromTag(value)
        End Function

        Private Function GetCleverBrushFromTag(ByVal Tag As String) As LinearGradientBrush

            Select Case Tag
                Case "DataItem"
                    If IsEvo() Then
                        Return GetLinearGradientFromColor(System.Drawing.Color.Chocolate)
                    Else
                        ' Apart from the fallback, this is the only tag mapping that differs from
                        ' cGradientFromTag: DataItem without IsEvo uses PowderBlue instead of
                        ' LightBlue.
                        Return GetLinearGradientFromColor(System.Drawing.Color.PowderBlue)
                    End If

                Case "CalcItem"
                    If IsEvo() Then
                        Return GetLinearGradientFromColor(System.Drawing.Color.Orange)
                    Else
                        Return GetLinearGradientFromColor(System.Drawing.Color.RoyalBlue)
                    End If

                Case "LYellow"
                    Return GetLinearGradientFromColor(System.Drawing.Color.LightYellow)
                Case "LBlue"
                    Return GetLinearGradientFromColor(System.Drawing.Color.LightBlue)
                Case "Orange"
                    Return GetLinearGradientFromColor(System.Drawing.Color.Orange)
                Case "Green"
                    Return GetLinearGradientFromColor(System.Drawing.Color.LimeGreen)
                Case "Red"
                    Return GetLinearGradientFromColor(System.Drawing.Color.Tomato)
                Case "Purple"
                    Return GetLinearGradientFromColor(System.Drawing.Color.Magenta)
                Case "Yellow"
                    Return GetLinearGradientFromColor(System.Drawing.Color.Yellow)
                Case "Turq"
                    Return GetLinearGradientFromColor(System.Drawing.Color.Turquoise)
                Case Else
                    ' Unlike the stronger converter, the fallback goes through the shading helper,
                    ' so an unknown tag yields a gradient built from White and its
                    ' ControlPaint.Light shade.
                    Return GetLinearGradientFromColor(System.Drawing.Color.White)

            End Select

        End Function

        Private Function GetLinearGradientFromColor(ByVal Color As System.Drawing.Color) As LinearGradientBrush
            Dim BaseColor, LightColor, DarkColor, DarkDarkColor As System.Drawing.Color
            BaseColor = Color

            LightColor = System.Windows.Forms.ControlPaint.LightLight(BaseColor)
            BaseColor = System.Windows.Forms.ControlPaint.Light(BaseColor)
            DarkColor = System.Windows.Forms.ControlPaint.Dark(Color)
            DarkDarkColor = System.Windows.Forms.ControlPaint.DarkDark(Color)

            Dim bsc_TopColor As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(LightColor.A, LightColor.R, LightColor.G, LightColor.B)
            Dim bsc_BaseColor As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(BaseColor.A, BaseColor.R, BaseColor.G, BaseColor.B)

            Dim bsc_BottomColor As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(Color.A, Color.R, Color.G, Color.B)
            Dim bsc_2ndBottomColor As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(DarkColor.A, DarkColor.R, DarkColor.G, DarkColor.B)
            Dim bsc_3rdBottomColor As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(DarkDarkColor.A, DarkDarkColor.R, DarkDarkColor.G, DarkDarkColor.B)

            Dim colBackGradientTop As System.Windows.Media.Color = Colors.White
            Dim colBackGradientMiddleTop As System.Windows.Media.Color = Colors.White
            ' The centre uses the Light shade and the bottom the unmodified tag colour, whereas
            ' the stronger converter starts from the LightLight shade and reaches the tag colour
            ' by the middle.
            Dim colBackGradientCenter As System.Windows.Media.Color = bsc_BaseColor
            Dim colBackGradientBottom As System.Windows.Media.Color = bsc_BottomColor

            Dim tmpFirstGradientStop As GradientStop = New GradientStop(colBackGradientTop, 0)
            Dim tmpSecondGradientStop As GradientStop = New GradientStop(colBackGradientMiddleTop, 0.3)
            Dim tmpThirdGradientStop As GradientStop = New GradientStop(colBackGradientCenter, 0.5)
            Dim tmpFourthGradientStop As GradientStop = New GradientStop(colBackGradientBottom, 1.2)

            ' Three stops reach the collection: white at 0, the Light shade at 0.5 and the tag
            ' colour at 1.2.
            Dim colGradentStops As New GradientStopCollection()
            colGradentStops.Add(tmpFirstGradientStop)
            colGradentStops.Add(tmpThirdGradientStop)
            colGradentStops.Add(tmpFourthGradientStop)

            ' With the same axis, offset 0.5 lands at y=0.575 and offset 1.2 at y=1.52, below the
            ' element; the bottom edge y=1 corresponds to offset about 0.815, roughly 45 percent
            ' of the way from the Light shade to the tag colour, so the full tag colour never
            ' shows inside the element.
            Return New LinearGradientBrush(colGradentStops, New System.Windows.Point(0.5, -0.1), New System.Windows.Point(0.5, 1.25))

        End Function



        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return value
        End Function
    End Class

    ''' <summary>
    ''' Gives opacity 0.33 when the bound value equals an empty string and 0 otherwise, so the bound
    ''' element is faint while the value is empty and fully transparent once it has content.
    ''' </summary>
    Public Class cOpacityFromEmptyString
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            ' value is Object, so the comparison with "" is late-bound; IIf evaluates both results
            ' and returns the chosen one boxed as Object.
            Return IIf(value = "", 0.33, 0.0)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            ' Conversion back always yields an empty string, whatever opacity comes in.
            Return ""
        End Function
    End Class

    ''' <summary>
    ''' Appends a percent sign by string concatenation: 12 becomes "12%", and Nothing becomes just
    ''' "%".
    ''' </summary>
    Public Class cPercentageString
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Return CStr(value & "%")
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return value
        End Function
    End Class


    ''' <summary>
    ''' Copies every string of the bound ObservableCollection(Of String) into a new one in the same
    ''' order, leaving each element as it was.
    ''' </summary>
    Public Class cRestrictStringLength
        Implements IValueConverter

        Const MaximumLength As Integer = 9
        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Dim cont As New System.Collections.ObjectModel.ObservableCollection(Of String)

            ' CType throws InvalidCastException for any other collection type, and a Nothing value
            ' makes the For Each throw; because the result is a snapshot, later adds or removes on
            ' the source collection do not reach it.
            For Each tmp_item As String In CType(value, System.Collections.ObjectModel.ObservableCollection(Of String))
                cont.Add(tmp_item)
            Next
            Return cont
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            ' Conversion back always yields an empty string rather than a collection.
            Return ""
        End Function
    End Class

End Namespace


Namespace Evdavia.ValueConverters
    ''' <summary>
    ''' Maps True to Visible and False to Collapsed, so the hidden element also gives up its layout
    ''' space.
    ''' </summary>
    Public Class cVisibilityFromBoolean
        Implements System.Windows.Data.IValueConverter
        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            ' CType follows Visual Basic conversion rules, so strings such as "True" and numbers
            ' are accepted too; Nothing converts to False and therefore gives Collapsed.
            Return IIf(CType(value, Boolean), Visibility.Visible, Visibility.Collapsed)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            ' Only Visible maps back to True; Collapsed and Hidden both give False.
            Return IIf(value = Visibility.Visible, True, False)
        End Function
    End Class

    ''' <summary>
    ''' Scales a bound number by the ConverterParameter: both go through
    ''' GetDoubleFromStringWithPointAsDecimalSymbol and are multiplied, so if they come back as 400
    ''' and 0.25 the result is 100.
    ''' </summary>
    Public Class cWidthPercentageConverter
        Implements System.Windows.Data.IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Return GetDoubleFromStringWithPointAsDecimalSymbol(value) * GetDoubleFromStringWithPointAsDecimalSymbol(parameter)
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            ' The scaled number is handed back unchanged; it is not divided by the parameter
            ' again.
            Return value
        End Function
    End Class



    ''' <summary>
    ''' Combines two bound Booleans into one visibility: Visible only when values(0) is True and
    ''' values(1) is False, otherwise Collapsed.
    ''' </summary>
    Public Class TextInputToVisibilityConverter
        Implements IMultiValueConverter
        Public Function Convert(values() As Object, targetType As System.Type,
                                parameter As Object, culture As System.Globalization.CultureInfo) As Object _
                                Implements IMultiValueConverter.Convert
            ' If either input is not a Boolean, for example while a binding has not produced a
            ' value yet, the check is skipped and the result is Visible; an array with fewer than
            ' two entries makes the indexing throw.
            If TypeOf (values(0)) Is Boolean AndAlso TypeOf (values(1)) Is Boolean Then
                ' values(0) is negated, so True there means no text: values(0)=True with
                ' values(1)=False gives Visible, while values(0)=False gives Collapsed whatever
                ' the focus.
                Dim hasText As Boolean = Not CBool(values(0))
                Dim hasFocus As Boolean = CBool(values(1))

                If (hasFocus OrElse hasText) Then _
                    Return Visibility.Collapsed
            End If
            Return Visibility.Visible
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As System.Type,
                                    parameter As Object, culture As System.Globalization.CultureInfo) _
                                    As Object() Implements IMultiValueConverter.ConvertBack
            ' Conversion back is not supported and throws if a two-way binding attempts it.
            Throw New NotImplementedException
        End Function
    End Class

End Namespace
