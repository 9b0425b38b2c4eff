Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.Encoding
Imports TelraVik.RibbonAddIn.CadQuantityTable

Friend NotInheritable Class CadQuantityExchange
    Friend Shared Function Read(path As String) As List(Of TextItem)
        Dim info As New FileInfo(path)
        ' Files over 16 MiB are rejected before any text is read into memory.
        If info.Length > 16L * 1024L * 1024L Then Throw New InvalidDataException("표 전송 파일이 너무 큽니다.")
        Dim text As String
        ' Strict UTF-8 first: invalid bytes throw instead of becoming replacement characters, and
        ' that is what triggers the fallback.
        Try
            text = File.ReadAllText(path, New UTF8Encoding(False, True))
        Catch ex As DecoderFallbackException
            ' Code page 949 is also strict, so a file valid in neither encoding fails here.
            text = File.ReadAllText(path, GetEncoding(949, Global.System.Text.EncoderFallback.ExceptionFallback, Global.System.Text.DecoderFallback.ExceptionFallback))
        End Try

        ' Drops a BOM and CRs, so LF and CRLF files split alike.
        Dim line = text.TrimStart(ChrW(&HFEFF)).Replace(vbCr, "").TrimEnd(vbLf).Split(vbLf)
        ' Header "WSQUANTITY<tab>1", at least one record line, then a trailer line.
        If line.Length < 3 OrElse line(0) <> "WSQUANTITY" & vbTab & "1" Then Throw New InvalidDataException("TelraVik 표 전송 파일이 아닙니다.")

        Dim items As New List(Of TextItem)
        ' Records are every line between the header and the trailer.
        For i = 1 To line.Length - 2
            Dim field = line(i).Split(vbTab)
            ' Fields are TEXT, three numbers, the text, and an optional origin that defaults to
            ' the file path.
            If (field.Length <> 5 AndAlso field.Length <> 6) OrElse field(0) <> "TEXT" Then Throw New InvalidDataException("표 전송 레코드가 잘못되었습니다.")
            Dim values(2) As Double
            For value = 0 To 2
                If Not Double.TryParse(field(value + 1), NumberStyles.Float, CultureInfo.InvariantCulture, values(value)) OrElse
                   Double.IsNaN(values(value)) OrElse Double.IsInfinity(values(value)) Then Throw New InvalidDataException("좌표 또는 문자 높이가 잘못되었습니다.")
            Next
            If values(2) <= 0 Then Throw New InvalidDataException("문자 높이는 0보다 커야 합니다.")
            items.Add(New TextItem(Unescape(field(4)), values(0), values(1), values(2)) With {.Origin = If(field.Length = 6, Unescape(field(5)), path)})
        Next

        ' The trailer must carry the exact record count, so a file cut off mid-export fails here.
        If line(line.Length - 1) <> "END" & vbTab & items.Count.ToString(CultureInfo.InvariantCulture) Then
            Throw New InvalidDataException("CAD 내보내기가 완료되지 않았습니다. WSQEXPORT를 다시 실행하세요.")
        End If
        Return items
    End Function

    ''' <summary>
    ''' Accepts only \\, \t, \n and \r; any other escape or a trailing backslash throws.
    ''' </summary>
    Private Shared Function Unescape(s As String) As String
        Dim o As New StringBuilder
        For i = 0 To s.Length - 1
            If s(i) <> ChrW(92) Then
                o.Append(s(i))
                Continue For
            End If

            ' Skips past the backslash so the escape letter is read and not copied.
            i += 1
            If i >= s.Length Then Throw New InvalidDataException("문자 이스케이프가 잘못되었습니다.")
            Select Case s(i)
                Case ChrW(92) : o.Append(ChrW(92))
                Case "t"c : o.Append(vbTab)
                Case "n"c : o.Append(vbLf)
                Case "r"c : o.Append(vbCr)
                Case Else : Throw New InvalidDataException("문자 이스케이프가 잘못되었습니다.")
            End Select
        Next
        Return o.ToString
    End Function
End Class
