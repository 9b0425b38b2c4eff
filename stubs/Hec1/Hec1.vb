' Stand-in for the HEC-1 flood hydrograph program (HEC1.EXE), which is not here. It reads the
' reservoir deck that ReservoirHec1 writes (fixed-column cards), routes the inflow through the
' deck's own storage and outflow tables (modified Puls), and writes the OUT file, the PUNCH
' hydrographs and a DSS file in plain text (pathname, then values) in place of the binary format.
' Start: the file names on stdin, in the working folder: input deck, output, DSS.
Imports System.Globalization

Module Hec1
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>DSS records written by ZW cards, by "A/B/C/E/F".</summary>
    Private ReadOnly Dss As New Dictionary(Of String, Double())
    ''' <summary>Flows set aside by WP cards, by diversion name.</summary>
    Private ReadOnly Diverted As New Dictionary(Of String, Double())

    Function Main() As Integer
        Dim deckName = Console.ReadLine(), outName = Console.ReadLine(), dssName = Console.ReadLine()
        Dim deck = File.ReadAllLines(deckName)
        Dim it = deck.First(Function(l) l.StartsWith("IT"))
        Dim nmin = CInt(Number(it, 0)), nq = CInt(Number(it, 3))
        Dim interval = If(nmin = 60, "1HOUR", nmin.ToString(Inv) & "MIN")
        Dim report As New List(Of String) From {"HEC-1 FLOOD HYDROGRAPH (STAND-IN)", " " & deck(0).Substring(2).Trim(), " INPUT " & deckName & ", " & nq & " ORDINATES AT " & nmin & " MIN", ""}
        Dim punch As New List(Of String)
        Dim hydrograph(nq - 1) As Double
        Dim kk = 0
        Do
            kk = Array.FindIndex(deck, kk, Function(l) l.StartsWith("KK"))
            If kk < 0 Then Exit Do
            Dim last = Array.FindIndex(deck, kk + 1, Function(l) l.StartsWith("KK") OrElse l.StartsWith("ZZ"))
            Dim cards = deck.Skip(kk).Take(If(last < 0, deck.Length, last) - kk).ToList()
            Dim name = Field(cards(0), 0).Trim()
            Dim stage As Double() = Nothing, storage As Double() = Nothing
            Dim qi = Values(cards, "QI")
            If qi.Length > 0 Then hydrograph = qi
            For Each zr In cards.Where(Function(c) c.StartsWith("ZR"))
                hydrograph = Dss(PathName(zr))
            Next
            Dim rs = cards.FirstOrDefault(Function(c) c.StartsWith("RS"))
            If rs IsNot Nothing Then Route(cards, rs, nmin * 60.0, hydrograph, stage, storage)
            For Each wr In cards.Where(Function(c) c.StartsWith("WR"))
                hydrograph = Diverted(Field(wr, 0).Trim())
            Next
            For Each zw In cards.Where(Function(c) c.StartsWith("ZW"))
                Dim kind = Part(zw, "C")
                Dss(PathName(zw.Replace(" F=", " E=" & interval & " F="))) = If(kind = "STAGE", stage, If(kind = "STORE", storage, hydrograph))
            Next

            Dim peak = Array.IndexOf(hydrograph, hydrograph.Max())
            report.Add(" STATION " & name)
            report.Add("   PEAK FLOW (CMS)   TIME OF PEAK (MIN)")
            report.Add(hydrograph(peak).ToString("0.00", Inv).PadLeft(18) & (peak * nmin).ToString(Inv).PadLeft(21))
            If stage IsNot Nothing Then
                report.Add("   PEAK STAGE (METERS)")
                report.Add(stage.Max().ToString("0.00", Inv).PadLeft(18))
                report.Add("   PEAK STORAGE (1000 CU M)")
                report.Add(storage.Max().ToString("0.000", Inv).PadLeft(18))
            End If
            report.Add("")
            Dim ko = cards.FirstOrDefault(Function(c) c.StartsWith("KO"))
            If ko IsNot Nothing AndAlso Number(ko, 3) = 1 Then
                punch.Add(" HYDROGRAPH " & name & ", " & nq & " ORDINATES, " & nmin & " MIN")
                For i = 0 To nq - 1 Step 5
                    punch.Add(String.Concat(hydrograph.Skip(i).Take(5).Select(Function(v) v.ToString("0.00000000E+00", Inv).PadLeft(16))))
                Next
            End If
            kk += 1
        Loop
        report.Add(" NORMAL END OF HEC-1")
        File.WriteAllLines(outName, report)
        File.WriteAllLines("PUNCH", punch)
        File.WriteAllLines(dssName, Dss.SelectMany(Function(r) {"/" & r.Key & "/"}.Concat(r.Value.Select(Function(v) v.ToString("R", Inv)))))
        Console.WriteLine("HEC-1 (stand-in): " & deckName & " -> " & outName & ", PUNCH, " & dssName)
        Return 0
    End Function

    ''' <summary>
    ''' Level-pool routing of the hydrograph on the station's tables: SV with the SE that follows
    ''' it, SQ with the SE that follows it. Per step, 2S2/dt + O2 = I1 + I2 + 2S1/dt − O1, less the
    ''' pumped flow of both ends; the level comes from that sum, linear between the table's levels.
    ''' </summary>
    Private Sub Route(cards As List(Of String), rs As String, dt As Double, ByRef flow As Double(), ByRef stage As Double(), ByRef storage As Double())
        Dim tables As New Dictionary(Of String, Double())
        Dim owner = ""
        For Each c In cards
            Dim tag = c.Substring(0, 2)
            If tag = "SV" OrElse tag = "SQ" Then owner = tag
            If tag = "SV" OrElse tag = "SQ" OrElse tag = "SE" Then
                Dim key = If(tag = "SE", "SE" & owner, tag)
                tables(key) = If(tables.ContainsKey(key), tables(key), {}).Concat(Values(c)).ToArray()
            End If
        Next
        Dim levels = tables("SESV").Union(tables("SESQ")).OrderBy(Function(z) z).ToArray()
        Dim s = levels.Select(Function(z) Interp(tables("SESV"), tables("SV"), z)).ToArray()
        Dim q = levels.Select(Function(z) Interp(tables("SESQ"), tables("SQ"), z)).ToArray()
        Dim indication = levels.Select(Function(z, k) 2 * s(k) * 1000 / dt + q(k)).ToArray()
        Dim pumps = cards.Where(Function(c) c.StartsWith("WP")).ToList()
        Dim n = flow.Length
        Dim outflow(n - 1) As Double, pumped(n - 1) As Double, running(pumps.Count - 1) As Boolean
        Dim shares = pumps.Select(Function(p) New Double(n - 1) {}).ToArray()
        stage = New Double(n - 1) {} : storage = New Double(n - 1) {}
        stage(0) = Number(rs, 2)
        storage(0) = Interp(levels, s, stage(0)) : outflow(0) = Interp(levels, q, stage(0))
        For j = 0 To n - 1
            ' Each pump group runs from the last level: on at or above its on-level, off at or
            ' below its off-level, unchanged between.
            Dim before = stage(Math.Max(0, j - 1))
            For p = 0 To pumps.Count - 1
                If before >= Number(pumps(p), 0) Then running(p) = True
                If before <= Number(pumps(p), 2) Then running(p) = False
                If running(p) Then shares(p)(j) = Number(pumps(p), 1) : pumped(j) += shares(p)(j)
            Next
            If j = 0 Then Continue For
            Dim sum = flow(j - 1) + flow(j) + 2 * storage(j - 1) * 1000 / dt - outflow(j - 1) - pumped(j - 1) - pumped(j)
            ' The segment holding the sum; below the table the level stays at its bottom, above it
            ' the last segment is extended.
            Dim k = 1
            Do While k < levels.Length - 1 AndAlso indication(k) < sum : k += 1 : Loop
            Dim t = If(sum <= indication(0), 0, (sum - indication(k - 1)) / (indication(k) - indication(k - 1)))
            stage(j) = levels(k - 1) + t * (levels(k) - levels(k - 1))
            storage(j) = s(k - 1) + t * (s(k) - s(k - 1))
            outflow(j) = q(k - 1) + t * (q(k) - q(k - 1))
        Next
        For p = 0 To pumps.Count - 1
            Dim name = Field(pumps(p), 3).Trim()
            Diverted(name) = If(Diverted.ContainsKey(name), Diverted(name).Zip(shares(p), Function(a, b) a + b).ToArray(), shares(p))
        Next
        flow = outflow
    End Sub

    Private Function Interp(x As Double(), y As Double(), v As Double) As Double
        If v <= x(0) Then Return y(0)
        Dim k = 1
        Do While k < x.Length - 1 AndAlso x(k) < v : k += 1 : Loop
        If v >= x(k) Then Return y(k)
        Return y(k - 1) + (y(k) - y(k - 1)) * (v - x(k - 1)) / (x(k) - x(k - 1))
    End Function

    ''' <summary>Field 0 is columns 3–8, field k ≥ 1 columns 9 + 8(k − 1) to 16 + 8(k − 1).</summary>
    Private Function Field(card As String, k As Integer) As String
        Dim start = If(k = 0, 2, 8 + 8 * (k - 1)), width = If(k = 0, 6, 8)
        If start >= card.Length Then Return ""
        Return card.Substring(start, Math.Min(width, card.Length - start))
    End Function

    Private Function Number(card As String, k As Integer) As Double
        Dim text = Field(card, k).Trim()
        Return If(text = "", 0, Double.Parse(text, NumberStyles.Float, Inv))
    End Function

    ''' <summary>The filled numeric fields of one card, in order.</summary>
    Private Function Values(card As String) As IEnumerable(Of Double)
        Return Enumerable.Range(0, 10).Where(Function(k) Field(card, k).Trim() <> "").Select(Function(k) Number(card, k))
    End Function

    Private Function Values(cards As List(Of String), tag As String) As Double()
        Return cards.Where(Function(c) c.StartsWith(tag)).SelectMany(Function(c) Values(c)).ToArray()
    End Function

    ''' <summary>The value of part X= of a ZW/ZR card.</summary>
    Private Function Part(card As String, letter As String) As String
        Dim m = Text.RegularExpressions.Regex.Match(card, "\b" & letter & "=(\S*)")
        Return If(m.Success, m.Groups(1).Value, "")
    End Function

    Private Function PathName(card As String) As String
        Return String.Join("/", {"A", "B", "C", "E", "F"}.Select(Function(p) Part(card, p)))
    End Function
End Module
