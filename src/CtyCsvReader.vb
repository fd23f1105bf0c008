' Reads a comma-separated country file line by line, turns each non-blank line into a DxccEntity
' and returns the whole set sorted by entity name. LoadEntities does the reading and splitting.
' ParseInteger and ParseDouble convert numeric fields with the invariant culture, and any bad
' value becomes a FormatException naming the field and line. Any other non-blank line must yield
' exactly ten fields; otherwise loading stops with an exception and no partial list is returned.
Imports System.Globalization
Imports System.IO

''' <summary>
''' Parses the standard cty.csv country file into a list of DxccEntity objects.
''' </summary>
Public NotInheritable Class CtyCsvReader

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Loads all DXCC entities from the given cty.csv file path.
    ''' </summary>
    ''' <param name="filePath">Full path to cty.csv.</param>
    ''' <returns>List of DxccEntity sorted by entity name.</returns>
    Public Shared Function LoadEntities(ByVal filePath As String) As List(Of DxccEntity)
        ' A null, empty or nonexistent path fails here, before any reader is opened.
        If String.IsNullOrEmpty(filePath) OrElse Not File.Exists(filePath) Then
            Throw New FileNotFoundException("The DXCC country file (cty.csv) was not found at the specified path.",
                                            filePath)
        End If

        Dim results As New List(Of DxccEntity)()
        Dim lineNumber As Integer = 0

        Using reader As New StreamReader(filePath)
            While Not reader.EndOfStream
                Dim line As String = reader.ReadLine()
                ' Counted before the blank-line check, so reported numbers match physical lines in
                ' the file, blank ones included.
                lineNumber += 1

                If String.IsNullOrWhiteSpace(line) Then Continue While

                ' Split with a limit of 10 so that any commas inside the prefix data
                ' string are preserved in the final element.
                Dim fields() As String = line.Split(New Char() {","c}, 10)
                ' Split with a limit never returns more than ten parts, so this only rejects lines
                ' with fewer than nine commas.
                If fields.Length <> 10 Then
                    Throw New FormatException(String.Format(CultureInfo.InvariantCulture,
                                                            "cty.csv line {0} is malformed. Expected 10 fields, but found {1}.",
                                                            lineNumber, fields.Length))
                End If

                ' Held in locals so their signs can be flipped below; for example, a raw longitude
                ' of 74.5 is stored as -74.5, and a raw offset of -5.5 becomes 5.5.
                Dim rawLongitude As Double = ParseDouble(fields(7), lineNumber, "longitude")
                Dim rawUtcOffsetHours As Double = ParseDouble(fields(8), lineNumber, "UTC offset")

                ' The cty.csv file stores longitude and UTC offset with inverted signs.
                ' Normalize once here to keep the public model consistent.
                Dim entity As New DxccEntity() With {
                    .PrimaryPrefix = fields(0).Trim(),
                    .EntityName = fields(1).Trim(),
                    .DxccNumber = ParseInteger(fields(2), lineNumber, "DXCC number"),
                    .Continent = fields(3).Trim().ToUpperInvariant(),
                    .CqZone = ParseInteger(fields(4), lineNumber, "CQ zone"),
                    .ItuZone = ParseInteger(fields(5), lineNumber, "ITU zone"),
                    .Latitude = ParseDouble(fields(6), lineNumber, "latitude"),
                    .Longitude = -rawLongitude,
                    .UtcOffsetHours = -rawUtcOffsetHours,
                    .PrefixData = fields(9).Trim(),
                    .WindowsTimeZoneId = String.Empty
                }

                results.Add(entity)
            End While
        End Using

        ' Sorted once after every line is read, ignoring case under the current culture, so the
        ' order can vary with the machine's culture settings.
        results.Sort(Function(leftEntity, rightEntity) _
            String.Compare(leftEntity.EntityName, rightEntity.EntityName, StringComparison.CurrentCultureIgnoreCase))

        Return results
    End Function

    Private Shared Function ParseInteger(ByVal value As String, ByVal lineNumber As Integer, ByVal fieldName As String) As Integer
        Dim parsedValue As Integer
        ' Whitespace is trimmed before parsing, but the error message quotes the untrimmed text.
        If Not Integer.TryParse(value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, parsedValue) Then
            Throw New FormatException(String.Format(CultureInfo.InvariantCulture,
                                                    "Invalid {0} ('{1}') on cty.csv line {2}.",
                                                    fieldName, value, lineNumber))
        End If
        Return parsedValue
    End Function

    Private Shared Function ParseDouble(ByVal value As String, ByVal lineNumber As Integer, ByVal fieldName As String) As Double
        Dim parsedValue As Double
        ' Float style accepts a sign, a decimal point and an exponent but not thousands
        ' separators, and the invariant culture fixes the decimal mark as a period.
        If Not Double.TryParse(value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, parsedValue) Then
            Throw New FormatException(String.Format(CultureInfo.InvariantCulture,
                                                    "Invalid {0} ('{1}') on cty.csv line {2}.",
                                                    fieldName, value, lineNumber))
        End If
        Return parsedValue
    End Function

End Class
