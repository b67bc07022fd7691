' Supplies localized UI text from an embedded tab-separated table, plus per-language fonts and
' language tags. Load reads the header to find each known code's column, then stores one string
' per Codes entry under each row's first cell. Use sets the current index that T reads; T falls
' back to English for empty cells and returns the key itself for unknown keys. Load must run
' before T can return anything but keys.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows.Markup
Imports System.Windows.Media

Friend Module Lang

    Public ReadOnly Codes As String() = {"ja", "en", "de", "zh", "pt", "nl", "fr", "ko"}
    Public ReadOnly NativeNames As String() = {"日本語", "English", "Deutsch", "简体中文", "Português", "Nederlands", "Français", "한국어"}

    Private Const EnglishIndex As Integer = 1

    Private ReadOnly table As New Dictionary(Of String, String())(StringComparer.Ordinal)
    Private ReadOnly fonts As New Dictionary(Of String, FontFamily)(StringComparer.Ordinal)
    Private current As Integer = EnglishIndex

    Public Sub Load()
        Using reader As New StreamReader(Embedded.Open("strings.tsv"), New UTF8Encoding(False))
            Dim header As String() = reader.ReadLine().Split(ControlChars.Tab)
            ' Each entry is the header position of the matching code, or -1 if that language has
            ' no column.
            Dim columns As Integer() = Codes.Select(Function(code) Array.IndexOf(header, code)).ToArray()

            Dim line As String = reader.ReadLine()
            Do While line IsNot Nothing
                Dim cells As String() = line.Split(ControlChars.Tab)
                ' Rows whose cell count differs from the header are skipped; a repeated key keeps
                ' its last row.
                If cells.Length = header.Length Then
                    ' i > 0 excludes both the key column and missing languages, which store "".
                    ' For example, with header "key ja en", de maps to -1 and gets "".
                    table(cells(0)) = columns.Select(Function(i) If(i > 0, cells(i), "")).ToArray()
                End If
                line = reader.ReadLine()
            Loop
        End Using
    End Sub

    Public Function Detect() As String
        Dim code As String = CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
        ' Only a code listed in Codes is returned; any other UI language gives "en".
        Return If(Array.IndexOf(Codes, code) >= 0, code, "en")
    End Function

    Public Function IsKnown(code As String) As Boolean
        Return code IsNot Nothing AndAlso Array.IndexOf(Codes, code) >= 0
    End Function

    Public Sub Use(code As String)
        Dim index As Integer = Array.IndexOf(Codes, code)
        ' An unknown or Nothing code selects English.
        current = If(index >= 0, index, EnglishIndex)
    End Sub

    Public ReadOnly Property Code As String
        Get
            Return Codes(current)
        End Get
    End Property

    Public ReadOnly Property NativeName As String
        Get
            Return NativeNames(current)
        End Get
    End Property

    Public Function T(key As String, ParamArray args As Object()) As String
        Dim row As String() = Nothing
        Dim text As String = key

        If table.TryGetValue(key, row) Then
            text = row(current)
            If String.IsNullOrEmpty(text) Then text = row(EnglishIndex)
        End If

        If args Is Nothing OrElse args.Length = 0 Then Return text

        Try
            ' Invariant culture keeps number formatting the same in every UI language; a malformed
            ' pattern returns the text unformatted.
            Return String.Format(CultureInfo.InvariantCulture, text, args)
        Catch ex As FormatException
            Return text
        End Try
    End Function

    Public Function Render(m As Msg) As String
        If m Is Nothing Then Return ""
        Return T(m.Key, m.Args)
    End Function

    Public Function FontFor(c As String) As FontFamily
        Dim font As FontFamily = Nothing
        ' Families are cached per code, so each code builds its fallback list once; unknown codes
        ' are cached with Segoe UI.
        If fonts.TryGetValue(c, font) Then Return font

        Select Case c
            Case "ja"
                font = New FontFamily("Yu Gothic UI, Meiryo UI, Segoe UI")
            Case "zh"
                font = New FontFamily("Microsoft YaHei UI, Microsoft YaHei, Segoe UI")
            Case "ko"
                font = New FontFamily("Malgun Gothic, Segoe UI")
            Case Else
                font = New FontFamily("Segoe UI")
        End Select

        fonts(c) = font
        Return font
    End Function

    Public Function TagFor(c As String) As XmlLanguage
        Select Case c
            Case "zh"
                Return XmlLanguage.GetLanguage("zh-Hans")
            Case "pt"
                Return XmlLanguage.GetLanguage("pt-BR")
            Case Else
                Return XmlLanguage.GetLanguage(c)
        End Select
    End Function

End Module
