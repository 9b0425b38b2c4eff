' Reads a line-per-record JSON transfer file exported from CAD into one in-memory result holding
' the outer boundary, parcels, labels, warnings and, when a center line is present, left/right
' zones. Read makes two passes: the first parses only the header to pick the text encoding, and
' the second parses every line as a JSON array whose first element names the record kind. Points,
' OpenLine and Number validate the geometry and numbers inside records, and Points expands the
' "POLY" arc form through CadPolylineArcs.Expand. After a matching END record, the center line is
' oriented from the upstream point and handed to CadLandLotZoning.Build together with the cut
' lines. ExtractLisp separately writes the embedded LISP resource to disk so it can be loaded on
' the CAD side.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.Json
Imports NetTopologySuite.Geometries

Friend NotInheritable Class CadLandLotExchange
  Friend Drawing As String
  Friend BoundaryId, BoundaryLayer As String
  Friend Boundary As Polygon
  ''' <summary>
  ''' Stays Nothing unless a CENTER record was read, because zones are only built in that case.
  ''' </summary>
  Friend Zones As List(Of CadLandLotZoning.Zone)
  Friend Parcels As New List(Of CadLandLotGeometry.Feature)
  Friend Labels As New List(Of CadLandLotGeometry.Label)
  Friend Warnings As New List(Of String)
  ''' <summary>REVERSE 1 numbers the sections from downstream, 0 from upstream.</summary>
  Friend ReverseNumbers As Boolean
  ''' <summary>
  ''' Copies the embedded resource into a per-user folder, overwriting any earlier copy because of
  ''' FileMode.Create, and returns the file path.
  ''' </summary>
  Friend Shared Function ExtractLisp() As String
    Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TelraVik", "CadBridge", "3.1.0.14")
    Directory.CreateDirectory(folder)
    Dim lispPath = Path.Combine(folder, "TelraVik_LandLot.lsp")
    Using stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("TelraVik.RibbonAddIn.CadBridge.lsp")
      If stream Is Nothing Then Throw New InvalidOperationException("CAD 전송 LISP 리소스가 없습니다.")
      Using output As New FileStream(lispPath, FileMode.Create, FileAccess.Write, FileShare.Read) : stream.CopyTo(output) : End Using : End Using
    Return lispPath
  End Function
  ''' <summary>
  ''' GetDouble throws if the element is not a JSON number, and NaN and infinities are also
  ''' rejected, so every coordinate is finite.
  ''' </summary>
  Private Shared Function Number(value As JsonElement) As Double
    Dim item = value.GetDouble()
    If Double.IsNaN(item) OrElse Double.IsInfinity(item) Then Throw New InvalidDataException("유효하지 않은 좌표/숫자입니다.")
    Return item
  End Function
  ''' <summary>
  ''' Accepts either a plain array of [x, y] pairs or a five-element ["POLY", closed flag, six
  ''' transform values, vertices, bulges] array, and returns at most one million entries; passing
  ''' Nothing for expectedClosed accepts both open and closed input.
  ''' </summary>
  Private Shared Function Points(value As JsonElement, Optional expectedClosed As Boolean? = Nothing) As List(Of Coordinate)
    If value.ValueKind <> JsonValueKind.Array OrElse value.GetArrayLength() > 1000000 Then Throw New InvalidDataException("꼭짓점 목록이 잘못되었거나 너무 큽니다.")
    If value.GetArrayLength() > 0 AndAlso value(0).ValueKind = JsonValueKind.String Then
      If value.GetArrayLength() <> 5 OrElse value(0).GetString() <> "POLY" Then Throw New InvalidDataException("원호 폴리선 전송 형식이 잘못되었습니다.")
      Dim flag = Number(value(1))
      If flag <> 0 AndAlso flag <> 1 Then Throw New InvalidDataException("폐합 정보가 잘못되었습니다.")
      Dim closed = flag = 1
      If expectedClosed IsNot Nothing AndAlso expectedClosed.Value <> closed Then Throw New InvalidDataException("폐합 정보가 일치하지 않습니다.")
      Dim transformValues = value(2).EnumerateArray().Select(Function(x)
                                                               Return Number(x)
                                                             End Function).ToArray()
      If transformValues.Length <> 6 Then Throw New InvalidDataException("블록 변환 정보가 잘못되었습니다.")
      Dim transform As New CadLandLotGeometry.Transform With {.A = transformValues(0), .B = transformValues(1), .C = transformValues(2), .D = transformValues(3), .X = transformValues(4), .Y = transformValues(5)}
      ' The vertex list must itself hold pairs, so a string in its first slot, which would be a
      ' nested POLY, is refused before the recursive call.
      If value(3).GetArrayLength() > 0 AndAlso value(3)(0).ValueKind <> JsonValueKind.Array Then Throw New InvalidDataException("중첩된 원호 전송 형식은 지원하지 않습니다.")
      Dim bulges = value(4).EnumerateArray().Select(Function(x)
                                                      Return Number(x)
                                                    End Function).ToList()
      Return CadPolylineArcs.Expand(Points(value(3)), bulges, closed, transform)
    End If
    Dim result As New List(Of Coordinate)
    For Each item In value.EnumerateArray()
      If item.GetArrayLength() <> 2 Then Throw New InvalidDataException("XY 좌표 쌍이 필요합니다.")
      result.Add(New Coordinate(Number(item(0)), Number(item(1))))
    Next
    Return result
  End Function
  ''' <summary>
  ''' Passing False means a POLY-form line must be flagged open, and the result must also be
  ''' non-empty, of positive length, unclosed and without self-intersections.
  ''' </summary>
  Private Shared Function OpenLine(value As JsonElement) As LineString
    Dim line = CadLandLotGeometry.Factory.CreateLineString(Points(value, False).ToArray())
    If line.IsEmpty OrElse line.Length <= 0 OrElse line.IsClosed OrElse Not line.IsSimple Then Throw New InvalidDataException("중심선/구분선은 자기 교차 없는 열린 선이어야 합니다.")
    Return line
  End Function
  Friend Shared Function Read(file As String, Optional progress As Action(Of String) = Nothing) As CadLandLotExchange
    If New FileInfo(file).Length > 512L * 1024L * 1024L Then Throw New InvalidDataException("전송 파일이 512MB를 넘습니다. 도면 범위를 나누세요.")
    ' Strict UTF-8 that throws on invalid bytes instead of substituting characters; this stays the
    ' decoder unless the header names ACP.
    Dim textEncoding As Encoding = New UTF8Encoding(False, True)
    ' The first pass reads only the header line, which must be legible before the real encoding is
    ' known.
    Using reader As New StreamReader(file, Encoding.UTF8, True)
      Dim header = If(reader.ReadLine(), "")
      Using document = JsonDocument.Parse(header)
        If document.RootElement(0).GetString() <> "WSLAND" OrElse (Number(document.RootElement(1)) <> 1 AndAlso Number(document.RootElement(1)) <> 2) Then Throw New InvalidDataException("WSLAND 전송 파일이 아닙니다.")
        Select Case document.RootElement(2).GetString()
          ' ACP decodes with the current culture's ANSI code page, and its exception fallbacks
          ' make undecodable bytes fail the read.
          Case "ACP" : textEncoding = Encoding.GetEncoding(CultureInfo.CurrentCulture.TextInfo.ANSICodePage, EncoderFallback.ExceptionFallback, DecoderFallback.ExceptionFallback)
          Case "UTF8" ' 기본 UTF-8 유지
          Case Else : Throw New InvalidDataException("전송 파일 문자 인코딩을 인식할 수 없습니다.")
        End Select
      End Using
    End Using
    Dim result As New CadLandLotExchange
    Dim centerLine As LineString = Nothing
    Dim upstream As Coordinate = Nothing
    Dim reverse As Boolean = False
    Dim cutLines As New List(Of LineString)
    Dim records As Integer = 0
    Dim ended = False
    Dim ids As New HashSet(Of String)(StringComparer.Ordinal)
    ' The second pass re-reads the header as record zero, so its checks run again under the chosen
    ' encoding.
    Using reader As New StreamReader(file, textEncoding, True)
      Do While Not reader.EndOfStream
        Dim line = reader.ReadLine()
        ' Blank lines, lines over 32 million characters and any line after END are rejected, so
        ' END must be the final line.
        If String.IsNullOrWhiteSpace(line) OrElse line.Length > 32000000 OrElse ended Then Throw New InvalidDataException("전송 파일의 행 또는 완료 표시가 잘못되었습니다.")
        Using document = JsonDocument.Parse(line, New JsonDocumentOptions With {.MaxDepth = 16})
          Dim root = document.RootElement
          If records = 0 AndAlso root(0).GetString() <> "WSLAND" Then Throw New InvalidDataException("파일 머리글이 없습니다.")
          Select Case root(0).GetString()
            Case "WSLAND"
              If records <> 0 OrElse root.GetArrayLength() <> 4 Then Throw New InvalidDataException("중복/잘못된 머리글입니다.")
              result.Drawing = root(3).GetString()
              ' Version 1 files are still accepted but only earn a warning.
              If Number(root(1)) = 1 Then result.Warnings.Add("이전 버전 전송 파일입니다. 원호가 포함된 도면은 최신 WSLAND로 다시 추출하세요.")
            Case "BOUNDARY"
              If result.Boundary IsNot Nothing Then Throw New InvalidDataException("전체 경계가 여러 개입니다.")
              result.BoundaryId = root(1).GetString() : result.BoundaryLayer = root(2).GetString() : result.Boundary = CadLandLotGeometry.MakePolygon(Points(root(3), True), True)
            Case "CENTER"
              If centerLine IsNot Nothing Then Throw New InvalidDataException("중심선이 여러 개입니다.")
              centerLine = OpenLine(root(1))
            Case "UPSTREAM"
              If upstream IsNot Nothing Then Throw New InvalidDataException("상류 끝 정보가 중복됩니다.")
              upstream = New Coordinate(Number(root(1)), Number(root(2)))
            Case "REVERSE"
              ' The local reverse flag records that a REVERSE line was seen, so a second one is
              ' refused even when both carry the same value.
              If reverse OrElse (Number(root(1)) <> 0 AndAlso Number(root(1)) <> 1) Then Throw New InvalidDataException("구간 번호 방향이 잘못되었습니다.")
              reverse = True : result.ReverseNumbers = Number(root(1)) = 1
            Case "CUT" : cutLines.Add(OpenLine(root(1))) : If cutLines.Count > 1000 Then Throw New InvalidDataException("구분선이 1,000개를 넘습니다.")
            Case "PARCEL"
              ' A non-empty problem text from CAD keeps the parcel but skips building its shape.
              Dim f As New CadLandLotGeometry.Feature With {.Id = root(1).GetString(), .Layer = root(2).GetString(), .Problem = root(5).GetString()}
              If Not ids.Add(f.Id) Then Throw New InvalidDataException("중복 객체 경로: " & f.Id)
              If f.Problem = "" Then
                Try
                  ' The closed flag in slot 3 is both what Points expects and what MakePolygon
                  ' receives; only ArgumentException is turned into the parcel's problem, while
                  ' malformed coordinates raised as InvalidDataException still abort the whole
                  ' read.
                  f.Shape = CadLandLotGeometry.MakePolygon(Points(root(4), Number(root(3)) = 1), Number(root(3)) = 1)
                Catch ex As ArgumentException
                  f.Problem = ex.Message
                End Try
              End If
              result.Parcels.Add(f)
            ' Labels whose text ParseLabel rejects are dropped without a warning.
            Case "LABEL" : Dim raw = root(5).GetString(), lotNumber As String = Nothing, landUse As String = Nothing : If CadLandLotGeometry.ParseLabel(raw, lotNumber, landUse) Then result.Labels.Add(New CadLandLotGeometry.Label With {.Id = root(1).GetString(), .Layer = root(2).GetString(), .Position = New Coordinate(Number(root(3)), Number(root(4))), .Raw = raw, .Number = lotNumber, .LandUse = landUse})
            Case "WARN" : result.Warnings.Add(root(1).GetString())
            Case "END"
              ' The count must equal the lines read before END, header included; a header, one
              ' boundary and two parcels mean END must carry 4.
              If Number(root(1)) <> records Then Throw New InvalidDataException("전송 행 수가 일치하지 않습니다. 다시 추출하세요.")
              ended = True
            Case Else : Throw New InvalidDataException("알 수 없는 전송 레코드: " & root(0).GetString())
          End Select
        End Using
        ' Incremented after every line, END included, which is what the count check above relies
        ' on.
        records += 1
        If progress IsNot Nothing AndAlso records Mod 100 = 0 Then progress("전송 파일 읽기: " & records.ToString() & "행 / 필지 " & result.Parcels.Count.ToString() & "개")
        If records > 2000000 Then Throw New InvalidDataException("전송 객체 수가 너무 많습니다.")
      Loop
    End Using
    ' A file that stops before END or never supplied a boundary is treated as incomplete.
    If Not ended OrElse result.Boundary Is Nothing Then Throw New InvalidDataException("완료되지 않은 전송 파일입니다. CAD에서 WSLAND를 다시 실행하세요.")
    If progress IsNot Nothing Then progress("전송 파일 읽기 완료 — 좌우 구역을 계산하는 중입니다...")
    If centerLine IsNot Nothing Then
      If upstream Is Nothing OrElse Not reverse Then Throw New InvalidDataException("중심선 방향/번호 정보가 누락되었습니다.")
      ' Flips the line so it starts at the end nearer the upstream point; with the start 10 units
      ' away and the end 3, it is reversed.
      If upstream.Distance(centerLine.StartPoint.Coordinate) > upstream.Distance(centerLine.EndPoint.Coordinate) Then centerLine = CType(centerLine.Reverse(), LineString)
      result.Zones = CadLandLotZoning.Build(result.Boundary, centerLine, cutLines, result.ReverseNumbers, Nothing)
    ElseIf upstream IsNot Nothing OrElse cutLines.Count > 0 OrElse reverse Then
      Throw New InvalidDataException("중심선 없이 구역 분할 정보가 있습니다.")
    End If
    Return result
  End Function
End Class
