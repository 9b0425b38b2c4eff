' Reads a tab-separated table exchange file into text items, each with X, Y, text height, text and
' an origin label. The file is decoded as strict UTF-8 first and re-read as code page 949 only if
' UTF-8 decoding fails. It must begin with the header "WSQUANTITY<tab>1", then hold TEXT records,
' then end with an END line whose count matches the record count. Text fields pass through
' Unescape to restore backslash escapes.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.Encoding
Imports TelraVik.RibbonAddIn.CadQuantityTable

Friend NotInheritable Class CadQuantityExchange
    Friend Shared Function Read(path As String) As List(Of TextItem)
        Dim info As New FileInfo(path)
        ' Files over 16 MiB are rejected before any text is read.
        If info.Length > 16L * 1024L * 1024L Then Throw New InvalidDataException("표 전송 파일이 너무 큽니다.")
        Dim text As String
        Try
            text = File.ReadAllText(path, New UTF8Encoding(False, True))
        Catch ex As DecoderFallbackException
            text = File.ReadAllText(path, GetEncoding(949, Global.System.Text.EncoderFallback.ExceptionFallback, Global.System.Text.DecoderFallback.ExceptionFallback))
        End Try

        ' A leading BOM is dropped, CRLF becomes LF and trailing newlines are removed before
        ' splitting, so "WSQUANTITY\t1\nTEXT…\nEND\t1\n" yields exactly three lines. Fewer than
        ' three means there is no room for the header, a record and the trailer.
        Dim lines = text.TrimStart(ChrW(&HFEFF)).Replace(vbCr, "").TrimEnd(vbLf).Split(vbLf)
        If lines.Length < 3 OrElse lines(0) <> "WSQUANTITY" & vbTab & "1" Then Throw New InvalidDataException("TelraVik 표 전송 파일이 아닙니다.")

        Dim items As New List(Of TextItem)
        ' The first line is the header and the last is the trailer, so only the lines between them
        ' are records.
        For i = 1 To lines.Length - 2
            Dim fields = lines(i).Split(vbTab)
            ' Field 4 holds the text and the optional field 5 holds an origin label.
            If (fields.Length <> 5 AndAlso fields.Length <> 6) OrElse fields(0) <> "TEXT" Then Throw New InvalidDataException("표 전송 레코드가 잘못되었습니다.")
            Dim values(2) As Double
            For value = 0 To 2
                If Not Double.TryParse(fields(value + 1), NumberStyles.Float, CultureInfo.InvariantCulture, values(value)) OrElse
                   Double.IsNaN(values(value)) OrElse Double.IsInfinity(values(value)) Then Throw New InvalidDataException("좌표 또는 문자 높이가 잘못되었습니다.")
            Next
            If values(2) <= 0 Then Throw New InvalidDataException("문자 높이는 0보다 커야 합니다.")
            ' Without a sixth field, the origin falls back to the path of the exchange file.
            items.Add(New TextItem(Unescape(fields(4)), values(0), values(1), values(2)) With {.Origin = If(fields.Length = 6, Unescape(fields(5)), path)})
        Next

        ' The trailer count must equal the number of parsed records, which rejects a file cut off
        ' during export.
        If lines(lines.Length - 1) <> "END" & vbTab & items.Count.ToString(CultureInfo.InvariantCulture) Then
            Throw New InvalidDataException("CAD 내보내기가 완료되지 않았습니다. WSQEXPORT를 다시 실행하세요.")
        End If
        Return items
    End Function

    ''' <summary>
    ''' A backslash followed by \, t, n or r becomes a backslash, tab, LF or CR, so "a\tb" becomes
    ''' "a&lt;tab&gt;b". A lone trailing backslash or any other escape letter throws.
    ''' </summary>
    Private Shared Function Unescape(s As String) As String
        Dim result As New StringBuilder
        For i = 0 To s.Length - 1
            If s(i) <> ChrW(92) Then
                result.Append(s(i))
                Continue For
            End If

            i += 1
            If i >= s.Length Then Throw New InvalidDataException("문자 이스케이프가 잘못되었습니다.")
            Select Case s(i)
                Case ChrW(92) : result.Append(ChrW(92))
                Case "t"c : result.Append(vbTab)
                Case "n"c : result.Append(vbLf)
                Case "r"c : result.Append(vbCr)
                Case Else : Throw New InvalidDataException("문자 이스케이프가 잘못되었습니다.")
            End Select
        Next
        Return result.ToString
    End Function
End Class
