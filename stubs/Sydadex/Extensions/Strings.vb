' Stands in for the engine's text and date helpers.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Namespace Sydadex.Common

    Public Module StringExtensions

        <Extension> Public Function NullIfEmpty(text As String) As String
            Return If(String.IsNullOrEmpty(text), Nothing, text)
        End Function

        <Extension> Public Function EmptyIfNull(text As String) As String
            Return If(text, String.Empty)
        End Function

        <Extension> Public Function IsNullOrEmpty(text As String) As Boolean
            Return String.IsNullOrEmpty(text)
        End Function

        <Extension> Public Function IsNotNullOrEmpty(text As String) As Boolean
            Return Not String.IsNullOrEmpty(text)
        End Function

        <Extension> Public Function Formato(format As String, ParamArray args As Object()) As String
            Return String.Format(format, args)
        End Function

        ''' <summary>Marks a text that is not to be translated; the text itself is kept.</summary>
        <Extension> Public Function NoTranslate(text As String) As String
            Return text
        End Function

        <Extension> Public Function Left(text As String, length As Integer) As String
            Return If(text Is Nothing OrElse text.Length <= length, text, text.Substring(0, length))
        End Function

        <Extension> Public Function Lines(text As String) As String()
            Return If(text Is Nothing, {}, text.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None))
        End Function

        <Extension> Public Function LinesCount(text As String) As Integer
            Return text.Lines.Length
        End Function

        <Extension> Public Function Hashtags(text As String) As IEnumerable(Of String)
            Return Regex.Matches(If(text, ""), "(?<!\w)#\w+").Select(Function(m) m.Value).ToList
        End Function

        <Extension> Public Function Join(items As IEnumerable(Of String), separator As String) As String
            Return String.Join(separator, items)
        End Function

        <Extension> Public Function JoinComma(items As IEnumerable(Of String)) As String
            Return String.Join(", ", items)
        End Function

        <Extension> Public Function ToInt(text As String) As Integer
            Return Integer.Parse(text, CultureInfo.InvariantCulture)
        End Function

        <Extension> Public Function RemoveNotNormalChars(text As String) As String
            Return Regex.Replace(text, "[^\p{L}\p{Nd} ._-]", "")
        End Function

        <Extension> Public Function IsFirstLetterCapitalized(text As String) As Boolean
            Dim first = If(text, "").FirstOrDefault(Function(c) Char.IsLetter(c))
            Return Char.IsUpper(first)
        End Function

        <Extension> Public Function CapitalizeFirstLetter(text As String) As String
            Dim i = If(text, "").ToList.FindIndex(Function(c) Char.IsLetter(c))
            Return If(i < 0, text, text.Substring(0, i) & Char.ToUpper(text(i)) & text.Substring(i + 1))
        End Function

        <Extension> Public Function Underlined(text As String) As String
            Return text & vbCrLf & New String("="c, text.Length)
        End Function

        <Extension> Public Function AddCrLf(text As String) As String
            Return text & vbCrLf
        End Function

        <Extension> Public Function DecodeBytesBase64(text As String) As Byte()
            Return Convert.FromBase64String(text)
        End Function

        ''' <summary>Case-insensitive match of the whole text with * and ? wildcards; "*.*" matches every text.</summary>
        <Extension> Public Function MatchWildCards(text As String, pattern As String) As Boolean
            If pattern = "*.*" Then Return True
            Return Regex.IsMatch(text, "^" & Regex.Escape(pattern).Replace("\*", ".*").Replace("\?", ".") & "$", RegexOptions.IgnoreCase)
        End Function

        <Extension> Public Function ToValidFilename(text As String) As String
            Return String.Concat(text.Select(Function(c) If(IO.Path.GetInvalidFileNameChars.Contains(c) OrElse "\/:*?""<>|".Contains(c), "_"c, c)))
        End Function

        <Extension> Public Function ToValidFilename(value As Date) As String
            Return value.ToString("yyyy-MM-dd HH-mm-ss", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>"name yyyy-MM-dd HH-mm-ss.extension" as a valid file name.</summary>
        <Extension> Public Function ToValidFilenameWithDate(name As String, value As Date, extension As String) As String
            Return $"{name} {value.ToValidFilename}.{extension}".ToValidFilename
        End Function

        <Extension> Public Function ToYYYYMM(value As Date) As String
            Return value.ToString("yyyyMM", CultureInfo.InvariantCulture)
        End Function

        <Extension> Public Function ToIsoFormatWithTime(value As Date) As String
            Return value.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        <Extension> Public Function UnixEpochToDateTime(seconds As Long) As Date
            Return DateTimeOffset.FromUnixTimeSeconds(seconds).LocalDateTime
        End Function

    End Module

End Namespace
