' Converts a StyleInfo's text settings into typed style properties: a semicolon-separated font
' string, a "#RRGGBB" back colour, a semicolon-separated border string and two alignment names.
' Assigning a StyleInfo, through the constructor or the StyleInfoSimple setter, runs
' SetPropertiesFromStyleInfo, which writes every parsed value through the public property setters,
' so each one also raises its matching ...Set event. During the constructor no handler can be
' attached yet, so those events reach no one; later reassignment through StyleInfoSimple does
' notify listeners. Width and TextFormat are never filled by parsing, only by callers.
Imports System.Runtime.CompilerServices


''' <summary>
''' StyleInfo Detailed
''' </summary>
''' <remarks></remarks>
Public Class StyleInfoDetail
    ''' <summary>
    ''' Matched case-insensitively against StyleInfo.HAlign by Enum.Parse, so "centre" gives Centre
    ''' while "center", which is not a member name, throws ArgumentException.
    ''' </summary>
    Public Enum HAlign
        Left
        Centre
        Right
    End Enum
    Public Enum VAlign
        Top
        Centre
        Bottom
    End Enum

    ''' <summary>
    ''' Filled from the border string's weight entries, e.g. "TopWeight:thick" sets TopBorder to
    ''' Thick.
    ''' </summary>
    Public Enum Border
        None
        Thin
        Thick
    End Enum

    Private mobjStyleInfo As StyleInfo
    Private mstrFontFamily As String
    Private mstrFontSize As String
    Private mFontStyle As System.Drawing.FontStyle
    Private mobjBackColor As System.Drawing.Color
    ''' <summary>
    ''' Nullable, so "no alignment given" stays distinct from Left or Top; the Border fields have no
    ''' such state and default to None.
    ''' </summary>
    Private mTextHAlign As HAlign?
    Private mTextVAlign As VAlign?
    Private mLeftBorder As Border
    Private mRightBorder As Border
    Private mTopBorder As Border
    Private mBottomBorder As Border
    Private mstrWidth As String
    Private mstrTextFormat As String

    Event FontFamilySet(ByVal fontFamily As String)
    Event FontSizeSet(ByVal fontSize As String)
    ''' <summary>
    ''' This is raised when the font style is set
    ''' </summary>
    ''' <param name="fontStyle"></param>
    Event FontStyleSet(ByVal fontStyle As System.Drawing.FontStyle)
    Event BackColorSet(ByVal backColor As System.Drawing.Color)
    Event HorizontalAlignmentSet(ByVal hAlign As Nullable(Of HAlign))
    Event VerticalAlignmentSet(ByVal vAlign As Nullable(Of VAlign))
    Event LeftBorderSet(ByVal leftBorder As Border)
    Event RightBorderSet(ByVal rightBorder As Border)
    Event TopBorderSet(ByVal topBorder As Border)
    Event BottomBorderSet(ByVal bottomBorder As Border)
    Event WidthSet(ByVal width As String)
    Event TextFormatSet(ByVal format As String)

    Public Sub New()
    End Sub

    Public Sub New(styleInfoSimple As StyleInfo)
        mobjStyleInfo = styleInfoSimple
        SetPropertiesFromStyleInfo()
    End Sub

    ''' <summary>
    ''' Splits each setting into "key:value" entries, e.g. "Name:Arial; Size:10" gives keys "Name"
    ''' and "Size" (keys trimmed) with values "Arial" and "10". Values are not trimmed and only the
    ''' text between the first and second colon is used, so "FontStyle: Bold" matches no style.
    ''' Properties absent from the StyleInfo are not reset and keep earlier values.
    ''' </summary>
    Private Sub SetPropertiesFromStyleInfo()
        Dim arrayVBar As String()
        Dim arrayColon As String()

        If Not (String.IsNullOrEmpty(mobjStyleInfo.Font)) Then
            arrayVBar = Split(mobjStyleInfo.Font, ";")
            For Each varArrayVBar As String In arrayVBar
                ' Entries without a colon, including the empty one after a trailing ";", are
                ' skipped.
                If InStr(varArrayVBar, ":") > 0 Then
                    Dim strPart As String = Trim(Split(varArrayVBar, ":")(0))
                    Dim strValue As String = Split(varArrayVBar, ":")(1)

                    Select Case strPart.ToUpper()
                        Case "NAME"
                            Me.FontFamily = strValue
                        Case "SIZE"
                            Me.FontSize = strValue
                        Case "FONTSTYLE"
                            ' Only a single Regular, Bold or Italic is recognised; any other text
                            ' leaves FontStyle unchanged.
                            Select Case strValue.ToUpper()
                                Case "REGULAR"
                                    Me.FontStyle = Drawing.FontStyle.Regular
                                Case "BOLD"
                                    Me.FontStyle = Drawing.FontStyle.Bold
                                Case "ITALIC"
                                    Me.FontStyle = Drawing.FontStyle.Italic
                            End Select

                    End Select

                End If
            Next
        End If

        If Not (String.IsNullOrEmpty(mobjStyleInfo.BackColor)) Then
            ' Only the seven-character "#RRGGBB" form, after trimming, is read; any other
            ' non-empty text leaves BackColor unchanged.
            If Left(Trim(mobjStyleInfo.BackColor), 1) = "#" And Len(Trim(mobjStyleInfo.BackColor)) = 7 Then
                Dim arrayRGB As String
                Dim strR As String
                Dim strG As String
                Dim strB As String

                ' Worked example: "#1A2B3C" gives "1A2B3C", so R = "1A" = 26, G = "2B" = 43, B =
                ' "3C" = 60. A non-hex digit makes Int16.Parse throw FormatException.
                arrayRGB = Right(Trim(mobjStyleInfo.BackColor), 6)
                strR = arrayRGB(0) + arrayRGB(1)
                strG = arrayRGB(2) + arrayRGB(3)
                strB = arrayRGB(4) + arrayRGB(5)

                Me.BackColor = Drawing.Color.FromArgb(Int16.Parse(strR, Globalization.NumberStyles.AllowHexSpecifier), _
                               Int16.Parse(strG, Globalization.NumberStyles.AllowHexSpecifier), _
                               Int16.Parse(strB, Globalization.NumberStyles.AllowHexSpecifier))
            End If
        End If

        ' Unlike Font and BackColor, Border is split without an empty check; an empty string
        ' yields one entry with no colon, so nothing is set.
        arrayVBar = Split(mobjStyleInfo.Border, ";")
        For Each varArrayVBar As String In arrayVBar
            If InStr(varArrayVBar, ":") > 0 Then
                Dim strPart As String = Trim(Split(varArrayVBar, ":")(0))
                Dim strValue As String = Split(varArrayVBar, ":")(1)

                Select Case strPart.ToUpper()
                    Case "TOPWEIGHT"
                        ' Enum.Parse ignores case; a name outside None, Thin and Thick throws
                        ' ArgumentException, and the returned Object is converted implicitly to
                        ' Border.
                        Me.TopBorder = [Enum].Parse(GetType(Border), strValue, True)
                    Case "BOTTOMWEIGHT"
                        Me.BottomBorder = [Enum].Parse(GetType(Border), strValue, True)
                    Case "LEFTWEIGHT"
                        Me.LeftBorder = [Enum].Parse(GetType(Border), strValue, True)
                    Case "RIGHTWEIGHT"
                        Me.RightBorder = [Enum].Parse(GetType(Border), strValue, True)
                    ' Line-style keys are recognised but do nothing, so only the weight entries
                    ' affect the borders.
                    Case "TOPLINESTYLE"

                    Case "BOTTOMLINESTYLE"

                    Case "LEFTLINESTYLE"

                    Case "RIGHTLINESTYLE"

                End Select

            End If
        Next

        ' Case-insensitive; a name that is not an enum member throws, leaving the properties
        ' parsed above already set.
        If Not (String.IsNullOrEmpty(mobjStyleInfo.HAlign)) Then
            Me.TextHAlign = [Enum].Parse(GetType(HAlign), mobjStyleInfo.HAlign, True)
        End If

        If Not (String.IsNullOrEmpty(mobjStyleInfo.VAlign)) Then
            Me.TextVAlign = [Enum].Parse(GetType(VAlign), mobjStyleInfo.VAlign, True)
        End If

    End Sub

    ''' <summary>
    ''' Reassigning re-runs the parser and raises events for each parsed value; setting Nothing
    ''' makes the parser's first read of Font fail with NullReferenceException.
    ''' </summary>
    Public Property StyleInfoSimple() As StyleInfo
        Get
            Return mobjStyleInfo
        End Get
        Set(ByVal value As StyleInfo)
            mobjStyleInfo = value
            SetPropertiesFromStyleInfo()
        End Set
    End Property

    ''' <summary>
    ''' As with every setter below, the event fires on each assignment, even when the value is
    ''' unchanged.
    ''' </summary>
    Public Property FontFamily() As String
        Get
            Return mstrFontFamily
        End Get
        Set(ByVal value As String)
            mstrFontFamily = value
            RaiseEvent FontFamilySet(value)
        End Set
    End Property

    Public Property FontSize() As String
        Get
            Return mstrFontSize
        End Get
        Set(ByVal value As String)
            mstrFontSize = value
            RaiseEvent FontSizeSet(value)
        End Set
    End Property

    Public Property FontStyle() As System.Drawing.FontStyle
        Get
            Return mFontStyle
        End Get
        Set(ByVal value As System.Drawing.FontStyle)
            mFontStyle = value
            RaiseEvent FontStyleSet(value)
        End Set
    End Property

    Public Property BackColor() As System.Drawing.Color
        Get
            Return mobjBackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            mobjBackColor = value
            RaiseEvent BackColorSet(value)
        End Set
    End Property

    ''' <summary>
    ''' Nothing means no alignment was given; the parser only ever assigns a value, so clearing is
    ''' left to callers.
    ''' </summary>
    Public Property TextHAlign() As Nullable(Of HAlign)
        Get
            Return mTextHAlign
        End Get
        Set(ByVal value As Nullable(Of HAlign))
            If value.HasValue Then
                mTextHAlign = value
            Else
                mTextHAlign = Nothing
            End If

            ' The event passes the nullable value as given, so listeners can tell a cleared
            ' alignment from a set one.
            RaiseEvent HorizontalAlignmentSet(value)
        End Set
    End Property

    Public Property TextVAlign() As Nullable(Of VAlign)
        Get
            Return mTextVAlign
        End Get
        Set(ByVal value As Nullable(Of VAlign))
            If value.HasValue Then
                mTextVAlign = value
            Else
                mTextVAlign = Nothing
            End If

            RaiseEvent VerticalAlignmentSet(value)
        End Set
    End Property

    Public Property LeftBorder() As Border
        Get
            Return mLeftBorder
        End Get
        Set(ByVal value As Border)
            mLeftBorder = value
            RaiseEvent LeftBorderSet(value)
        End Set
    End Property

    Public Property RightBorder() As Border
        Get
            Return mRightBorder
        End Get
        Set(ByVal value As Border)
            mRightBorder = value
            RaiseEvent RightBorderSet(value)
        End Set
    End Property

    Public Property TopBorder() As Border
        Get
            Return mTopBorder
        End Get
        Set(ByVal value As Border)
            mTopBorder = value
            RaiseEvent TopBorderSet(value)
        End Set
    End Property

    Public Property BottomBorder() As Border
        Get
            Return mBottomBorder
        End Get
        Set(ByVal value As Border)
            mBottomBorder = value
            RaiseEvent BottomBorderSet(value)
        End Set
    End Property

    ''' <summary>
    ''' Kept as free text and never parsed or validated here.
    ''' </summary>
    Public Property Width() As String
        Get
            Return mstrWidth
        End Get
        Set(ByVal value As String)
            mstrWidth = value
            RaiseEvent WidthSet(value)
        End Set
    End Property

    ''' <summary>
    ''' Like Width, set only by callers; no StyleInfo field feeds it.
    ''' </summary>
    Public Property TextFormat() As String
        Get
            Return mstrTextFormat
        End Get
        Set(ByVal value As String)
            mstrTextFormat = value
            RaiseEvent TextFormatSet(value)
        End Set
    End Property



End Class
