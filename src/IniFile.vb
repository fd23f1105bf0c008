Imports System.Globalization
Imports System.IO

''' <summary>
''' Reads the [Section] and Key=Value lines of config.ini and the map profile sidecars. Section
''' and key names match ignoring case; a missing key gives the caller's default.
''' </summary>
Public Class IniFile

    Private ReadOnly _sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' A file that does not exist leaves the values empty, so every lookup returns its default. A
    ''' key is the text before the first '=', so lines with no '=' or a leading '=' are skipped, and
    ''' a repeated key keeps its last value.
    ''' </summary>
    Public Sub Load(ByVal filePath As String)

        _sections.Clear()

        If String.IsNullOrEmpty(filePath) OrElse Not File.Exists(filePath) Then
            Return
        End If

        Dim values As Dictionary(Of String, String) = GetSection(String.Empty)

        For Each rawLine As String In File.ReadAllLines(filePath)

            Dim line As String = rawLine.Trim()

            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                values = GetSection(line.Substring(1, line.Length - 2).Trim())
                Continue For
            End If

            Dim separatorIndex As Integer = line.IndexOf("="c)

            If separatorIndex <= 0 Then
                Continue For
            End If

            values(line.Substring(0, separatorIndex).Trim()) = line.Substring(separatorIndex + 1).Trim()

        Next

    End Sub

    ''' <summary>
    ''' A key that is present with no value gives empty text, not the default.
    ''' </summary>
    Public Function GetString(ByVal section As String, ByVal key As String, ByVal defaultValue As String) As String

        Dim values As Dictionary(Of String, String) = Nothing
        Dim value As String = Nothing

        If _sections.TryGetValue(If(section, String.Empty).Trim(), values) AndAlso
           values.TryGetValue(If(key, String.Empty).Trim(), value) Then
            Return value
        End If

        Return defaultValue

    End Function

    ''' <summary>
    ''' Reads what Boolean.ToString writes, True or False in any case.
    ''' </summary>
    Public Function GetBoolean(ByVal section As String, ByVal key As String, ByVal defaultValue As Boolean) As Boolean

        Dim result As Boolean

        If Boolean.TryParse(GetString(section, key, String.Empty), result) Then
            Return result
        End If

        Return defaultValue

    End Function

    Public Function GetInteger(ByVal section As String, ByVal key As String, ByVal defaultValue As Integer) As Integer

        Dim result As Integer

        If Integer.TryParse(GetString(section, key, String.Empty), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then
            Return result
        End If

        Return defaultValue

    End Function

    Private Function GetSection(ByVal section As String) As Dictionary(Of String, String)

        Dim values As Dictionary(Of String, String) = Nothing

        If Not _sections.TryGetValue(section, values) Then
            values = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            _sections.Add(section, values)
        End If

        Return values

    End Function

End Class
