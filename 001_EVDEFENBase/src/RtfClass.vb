''' <summary>
''' Builds an RTF document one text fragment at a time. Each Append or Prepend call escapes the
''' text, wraps it in a colour switch, a left indent in twips (Indent times 15) and, in some
''' overloads, a font and size, and then adds it to the end or the start of a per-instance buffer.
''' RtfString wraps that buffer in a fixed header, font table, colour table and body start, so the
''' enum values index those tables directly. The buffer is never cleared in this class, so it grows
''' with every call.
''' </summary>
Public Class RtfClass

#Region " Class Data "
    ''' <summary>
    ''' The values are the \cf indexes into rtfColorTab: None (0) is the default slot made by the
    ''' empty entry after "\colortbl;", Black (1) through Gray (8) are the listed colours. The same
    ''' order indexes the Colors rows and RtfColorNames, so a new colour must be added to all three.
    ''' </summary>
    Public Enum RtfColor
        None
        Black
        First = Black
        Blue
        DarkCyan
        DarkGreen
        DarkMagenta
        DarkRed
        DarkYellow
        Gray
        Last = Gray
    End Enum

    Private Enum RtfColorComponent
        R
        G
        B
    End Enum

    ''' <summary>
    ''' The values index rtfFontStyles and match \f0 and \f1 in rtfFontTab.
    ''' </summary>
    Public Enum RtfFont
        First
        MicrosoftSansSerif = First
        CourierNew
        Last = CourierNew
    End Enum

    Private Shared rtfHead As String = "{\rtf1\ansi\deff0"
    Private Shared rtfFontTab As String = "{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}{\f1\fnil\fcharset0 Courier New;}}"
    Private Shared rtfColorTab As String = "{" & _
        "\colortbl;" _
        & "\red0\green0\blue0;" _
        & "\red0\green0\blue255;" _
        & "\red0\green128\blue128;" _
        & "\red0\green128\blue0;" _
        & "\red128\green0\blue128;" _
        & "\red128\green0\blue0;" _
        & "\red128\green128\blue0;" _
        & "\red128\green128\blue128;" _
        & "}"
    Private Shared rtfBodyStart As String = "\viewkind4\uc1\pard\lang1033\f0\fs20 "
    Private Shared rtfCrLf As String = "\par "
    Private Shared rtfLeftIndent As String = "\li"
    Private Shared rtfFontStyles() As String = {"\f0", "\f1"}
    Private Shared rtfFontSize As String = "\fs"
    Private Shared rtfEnd As String = "\par}"

    Public Shared RtfColorNames() As String = {"None", "Black", "Blue", "Dark Cyan", "Dark Green", "Dark Magenta", "Dark Red", "Dark Yellow", "Gray"}
    Public Shared RtfFontNames() As String = {"<default>", "Courier New"}
    Public Shared RtfFontProperNames() As String = {"Microsoft Sans Serif", "Courier New"}
    ''' <summary>
    ''' Row 0 serves RtfColor.None, so GetColor(None) returns black.
    ''' </summary>
    Private Shared Colors(,) As Integer = {{0, 0, 0}, _
                                           {0, 0, 0}, _
                                           {0, 0, 255}, _
                                           {0, 128, 128}, _
                                           {0, 128, 0}, _
                                           {128, 0, 128}, _
                                           {128, 0, 0}, _
                                           {128, 128, 0}, _
                                           {128, 128, 128}}

    Private RtfBuffer As String = ""

    Private internalMaxSize As Integer
    Private Const internalIndentPointsPerPixel As Integer = 15

#End Region


#Region " Class Construction/Finalization "
    ''' <summary>
    ''' The stored value is 16384 more than the value given; for example, setting 1000 stores 17384.
    ''' </summary>
    Public WriteOnly Property MaxSize() As Integer
        Set(ByVal Value As Integer)
            internalMaxSize = Value + 16384
        End Set
    End Property

    ''' <summary>
    ''' Built fresh on each read from the unchanged buffer, so repeated reads give the same text
    ''' until more is appended or prepended.
    ''' </summary>
    Public ReadOnly Property RtfString() As String
        Get
            Dim tmp As String = rtfHead & rtfFontTab & rtfColorTab & rtfBodyStart & RtfBuffer & rtfEnd
            Return tmp
        End Get
    End Property


#End Region

#Region " Public Methods "
    Private mIndent As Integer
    <Description(1, "This property, when set affects the Left Indent of all text Appended or Prepended to the RTF object.")> _
    Public Property Indent() As Integer
        Get
            Return mIndent
        End Get
        Set(ByVal Value As Integer)
            mIndent = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads one row of Colors by enum value; for example, DarkCyan (3) reads {0, 128, 128}. A
    ''' value outside 0 to 8 throws IndexOutOfRangeException.
    ''' </summary>
    Public Shared Function GetColor(ByVal color As RtfColor) As System.Drawing.Color
        Return System.Drawing.Color.FromArgb(Colors(color, RtfColorComponent.R), Colors(color, RtfColorComponent.G), Colors(color, RtfColorComponent.B))
    End Function

    Private Shared Function BuildFragment(ByVal text As String, ByVal c As RtfColor, ByVal indent As Integer, ByVal f As RtfFont, Optional ByVal size As Integer = 8) As String
        Dim pre As String = BuildFragment(text, c, indent)
        ' RTF \fs counts half-points, so the size is doubled; the default 8 gives "\fs16". The
        ' font and size come before the \li and colour part, so they apply to this fragment.
        pre = rtfFontStyles(f) & rtfFontSize & 2 * size & " " & pre
        pre = pre & vbCrLf
        Return pre
    End Function

    Private Shared Function BuildFragment(ByVal text As String, ByVal c As RtfColor, ByVal indent As Integer) As String
        Dim substring As String = text
        substring = substring.Replace("\", "\\")        'this line MUST come before the next line which introduces \par
        ' Braces are escaped because RTF uses them for groups; for example, "a\b{c}" becomes
        ' "a\\b\{c\}".
        substring = substring.Replace("{", "\{").Replace("}", "\}")
        ' Only CR+LF pairs become \par; a lone LF is left in the text.
        substring = substring.Replace(vbCrLf, rtfCrLf)
        If c <> RtfColor.None Then
            ' \cf0 switches back to the default colour at the end, so a colour never carries into
            ' later fragments.
            substring = "\cf" & c & " " & substring & "\cf0"
        End If
        ' The indent is already in twips here; for example, Indent = 2 writes "\li30".
        substring = rtfLeftIndent & indent & substring & vbCrLf
        Return substring
    End Function

    Private Sub CheckForTrim()
    End Sub

    Public Function PrependToRtf(ByVal text As String, ByVal c As RtfColor, ByVal f As RtfFont, ByVal size As Integer) As String
        ' Indent is read at call time, so a later change to Indent does not move fragments already
        ' in the buffer. The work is the change to RtfBuffer; no return value is set.
        RtfBuffer = BuildFragment(text, c, Me.mIndent * internalIndentPointsPerPixel, f, size) & RtfBuffer
    End Function

    Public Function AppendToRtf(ByVal text As String, ByVal c As RtfColor, ByVal f As RtfFont, ByVal size As Integer) As String
        RtfBuffer = RtfBuffer & BuildFragment(text, c, Me.mIndent * internalIndentPointsPerPixel, f, size)
    End Function

    Public Function PrependToRtf(ByVal text As String, ByVal c As RtfColor, ByVal f As RtfFont) As String
        RtfBuffer = BuildFragment(text, c, Me.mIndent * internalIndentPointsPerPixel, f) & RtfBuffer
    End Function

    Public Function AppendToRtf(ByVal text As String, ByVal c As RtfColor, ByVal f As RtfFont) As String
        RtfBuffer = RtfBuffer & BuildFragment(text, c, Me.mIndent * internalIndentPointsPerPixel, f)
    End Function

    Public Function PrependToRtf(ByVal text As String, ByVal c As RtfColor) As String
        ' The colour-only overloads write no \f or \fs, so the text keeps whatever font and size
        ' are in effect from the body start or from an earlier fragment.
        RtfBuffer = BuildFragment(text, c, Me.mIndent * internalIndentPointsPerPixel) & RtfBuffer
    End Function

    Public Function AppendToRtf(ByVal text As String, ByVal c As RtfColor) As String
        RtfBuffer = RtfBuffer & BuildFragment(text, c, Me.mIndent * internalIndentPointsPerPixel)
    End Function

#End Region

End Class 'RtfClass
