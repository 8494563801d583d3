<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Uses the same temp-folder setup as the first tests. Dispose closes every window a test leaves
''' open, such as Debug1 or a shown form.
''' </summary>
Public Class CL2GcodeIITests
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
    Private ReadOnly form As New CL2GcodeII With {.inFileName = "in.cl", .inPath = folder}

    ''' <summary>
    ''' Fixed preamble expected at the start of every written program, before the first tool or
    ''' motion line.
    ''' </summary>
    Private Shared ReadOnly header As String = "%" & vbLf & "O1234" & vbLf & "G00 G17 G20 G40 G49 G80 G90 G94 G98" & vbLf &
        "G52 X0. Y0." & vbLf & "G00 G28 G91 Z0." & vbLf
    ''' <summary>
    ''' Fixed closing block expected after the line carrying the last M09, ending with the same %
    ''' the preamble opens with.
    ''' </summary>
    Private Shared ReadOnly ending As String = "G91 G28 Z0. M05" & vbLf & "G28 Y0." & vbLf & "M30" & vbLf &
        "(CREATED WITH CL2GCODE BY PELDERIX)" & vbLf & "( COPYRIGHT PELDERIX 2018 VERSION 1.0.0 )" & vbLf & "%"
    ''' <summary>
    ''' Lines expected before every M06 except the first tool's.
    ''' </summary>
    Private Shared ReadOnly toolChange As String = "M09" & vbLf & "G00 G91 G28 Z0. M19" & vbLf & "M01" & vbLf

    ''' <summary>
    ''' Two CALL arcs: from (4, 4) round (4, 6) to (6, 6) clockwise through (2.5858, 7.4142), past
    ''' half a circle, then round (6, 8) to (8, 8) anticlockwise through (7.4142, 6.5858).
    ''' </summary>
    Private Shared ReadOnly callArcs As String() = {"FEDRAT/IPM , 10.0000", "GOTO  / 4.0000, 4.0000, 0.0000",
        "CALL  / ARC", "PPRINT/ POINTS", Point("START", 4, 4), Point("MIDDLE", 2.5858, 7.4142), Point("END", 6, 6), Point("CENTRE", 4, 6),
        "CALL  / ARC", "PPRINT/ POINTS", Point("START", 6, 6), Point("MIDDLE", 7.4142, 6.5858), Point("END", 8, 8), Point("CENTRE", 6, 8),
        "END"}

    ''' <summary>
    ''' Message box texts from the most recent Post, kept for the tests that check them.
    ''' </summary>
    Private messages As List(Of String)

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    ''' <summary>
    ''' Builds a PNT record. The label is padded to nine characters, X and Y are right-aligned in
    ''' nine with four decimals, and Z is fixed at 0 and K at 1. Invariant culture keeps the decimal
    ''' point under any test culture.
    ''' </summary>
    Private Shared Function Point(label As String, x As Double, y As Double) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "PNT/{0,-9}X={1,9:0.0000},       Y={2,9:0.0000},       Z=   0.0000,       K=   1.0000", label, x, y)
    End Function

    ''' <summary>Writes the records, numbered, as the CL input, clicks Post Code and returns what it wrote.</summary>
    Private Function Post(ParamArray records() As String) As String
        File.WriteAllLines(folder & "in.cl", records.Select(Function(r, n) (n + 1).ToString("0000") & " " & r))
        ' Any file dialog is answered with folder & "part2", so the program is read back from
        ' part2.nc.
        messages = Answer(Sub() form.bPost_Click(Nothing, EventArgs.Empty), folder & "part2")
        Return String.Join(vbLf, File.ReadAllLines(folder & "part2.nc"))
    End Function

    Private Shared Function DebugText() As String
        ' Single fails unless exactly one Debug1 window is open; Dispose closing all forms keeps
        ' that true from test to test.
        Return Application.OpenForms.OfType(Of Debug1).Single().Controls("tb_Debug1").Text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' This also closes the post form, since some tests Show it.
        For Each shown In Application.OpenForms.Cast(Of Form).ToArray()
            shown.Close()
        Next
    End Sub

    <Fact>
    Public Sub StartShowsTheInputFileAndTheVersion()
        ' Before any choice, lFname names ncvout.cl, and Label1 holds the version text.
        Assert.Equal("ncvout.cl|" & ChrW(169) & " PELDERIX 2018 Version 1.0.0",
                     Started(Of CL2GcodeII)(Function(shown) shown.Controls("lFname").Text & "|" & shown.Controls("Label1").Text))
    End Sub

    <Fact>
    Public Sub PostCodeWritesTheProgramAndEnablesQuit()
        ' Twenty-four records give Lines read = 24. The spindle start line joins the first X and Y
        ' with speed and direction. The next line takes Z0.5 from the second GOTO, so the first
        ' GOTO's Z1 is never written.
        Dim written = Post("PARTNO/ TEST", "LOADTL/1", "SPINDL/CLW , 1200", "COOLNT/FLOOD", "RAPID", "GOTO  / 1.0000, 2.0000, 1.0000",
            "GOTO  / 1.0000, 2.0000, 0.5000", "FEDRAT/IPM , 10.0000", "GOTO  / 1.0000, 2.0000, -0.2500", "GOTO  / 3.0000, 2.0000, -0.2500",
            "CIRCLE/ 3.0000, 3.0000, -0.2500, 0.0000, 0.0000, 1.0000, 1.0000", "GOTO  / 4.0000, 3.0000, -0.2500", "RAPID",
            "GOTO  / 4.0000, 3.0000, 1.0000", "LOADTL/2", "SPINDL/CLW , 800", "RAPID", "GOTO  / 5.0000, 5.0000, 0.1000",
            "CYCLE / DRILL, 0.5000, IPM, 8.0000, 0.1000", "GOTO  / 6.0000, 5.0000, 0.1000", "CYCLE / DRILL, 0.5000, IPM, 8.0000, 0.1000",
            "RAPID", "GOTO  / 6.0000, 5.0000, 1.0000", "END")
        ' After the first feed move only changed words are written, as in X3. and G0 Z1. The drill
        ' cycle writes Z as minus the depth 0.5, R from its last field and F from its feed. It
        ' then repeats as X6. and closes with G80 at the retract height.
        Assert.Equal(header & "M06 T1(TOOL CHANGE T1)" & vbLf & "G00 G90 G54 X1. Y2. S1200 M3" & vbLf & "G43 H1 Z0.5 M08" & vbLf &
            "G1 X1. Y2. Z-0.25 F10." & vbLf & "X3." & vbLf & "G3 X4. Y3. R1." & vbLf & "G0 Z1." & vbLf &
            toolChange & "M06 T2(TOOL CHANGE T2)" & vbLf & "G00 G90 G54 X5. Y5. S800 M3" & vbLf & "G43 H2 Z0.1 M08" & vbLf &
            "G81 G99 X5. Y5. Z-0.5 R0.1 F8." & vbLf & "X6." & vbLf & "G80 G0 Z1." & vbLf & "M09" & vbLf & ending, written)
        Assert.Equal({folder & "part2.nc Lines read = 24 Lines write = 27"}, messages)
        Assert.True(form.Controls("bQuit").Enabled)
    End Sub

    <Fact>
    Public Sub ChangeFileNameTakesTheChosenInputAndKeepsItWhenCancelled()
        ' The chosen file must exist for the dialog. Show makes Button1 visible, which
        ' PerformClick needs before it raises Click.
        File.WriteAllText(folder & "part2.cl", "")
        form.Show()
        Dim change = Sub() CType(form.Controls("Button1"), Button).PerformClick()
        ' The first click picks part2.cl, setting inPath, inFileName and the label. The second
        ' gets no name, so its dialog is cancelled and all three must stay unchanged.
        Answer(change, folder & "part2.cl")
        Answer(change)
        Assert.Equal(folder & "|part2.cl|part2.cl", form.inPath & "|" & form.inFileName & "|" & form.Controls("lFname").Text)
    End Sub

    <Fact>
    Public Sub DebugOnWritesEachCallArcIntoTheDebugWindow()
        ' With DebugOn, each CALL arc writes the X values of its start, middle, end and centre
        ' (here 4, 2.5858, 6 and 4), followed by the G-code line it produced.
        form.DebugOn = True
        Post(callArcs)
        Assert.StartsWith("Real Values" & vbCrLf & "X Values S,M,E,C " & vbCrLf & "4." & vbCrLf & "2.5858" & vbCrLf & "6." & vbCrLf & "4." & vbCrLf, DebugText())
        Assert.Contains(vbCrLf & "G2 X6. Y6. R-2." & vbCrLf, DebugText())
    End Sub

    <Fact>
    Public Sub Debug2OnListsTheCommandLineAtTheStart()
        form.Debug2On = True
        form.Show()
        ' Showing the form with Debug2On writes each command-line argument on its own line between
        ' two ### lines.
        Assert.Equal("###" & vbCrLf & String.Join(vbCrLf, Environment.GetCommandLineArgs()) & vbCrLf & "###" & vbCrLf, DebugText())
    End Sub

    <Fact>
    Public Sub CyclesFollowTheirKeywordAndEndWithG80AndZ()
        ' Each CYCLE record turns the GOTO before it into a cycle line. FACE gives G82, TAP gives
        ' G84 under CLW and G74 under CCLW, BORE gives G85, DEEP gives G83 with Q0.2, and DRILL
        ' gives G81. REAM after BORE writes no G word, only X4. and the new Z-0.6. A SPINDL change
        ' without LOADTL writes a new start line but no M06 or tool-change block.
        Assert.Equal(header & "M06 T1(TOOL CHANGE T1)" & vbLf & "G00 G90 G54 X1. Y0. S1000 M3" & vbLf & "G43 H1 Z0.1 M08" & vbLf &
            "G82 G99 X1. Y0. Z-0.5 R0.1 F8." & vbLf & "G84 G99 X2." & vbLf & "G85 G99 X3." & vbLf & "X4. Z-0.6" & vbLf &
            "G83 G99 X5. Z-0.7 Q0.2 F6." & vbLf & "G81 G99 X6. Z-0.5 F8." & vbLf & "G80 G0 Z1." & vbLf &
            "G00 G90 G54 X7. Y0. S500 M4" & vbLf & "G43 H1 Z0.1 M08" & vbLf & "G74 G99 X7. F8." & vbLf & "G80 G0 Z1." & vbLf & "M09" & vbLf & ending,
            Post("LOADTL/1", "SPINDL/CLW , 1000", "RAPID", "GOTO  / 1.0000, 0.0000, 0.1000",
            "CYCLE / FACE, 0.5000, IPM, 8.0000, 0.1000", "GOTO  / 2.0000, 0.0000, 0.1000", "CYCLE / TAP, 0.5000, IPM, 8.0000, 0.1000",
            "GOTO  / 3.0000, 0.0000, 0.1000", "CYCLE / BORE, 0.5000, IPM, 8.0000, 0.1000",
            "GOTO  / 4.0000, 0.0000, 0.1000", "CYCLE / REAM, 0.6000, IPM, 8.0000, 0.1000",
            "GOTO  / 5.0000, 0.0000, 0.1000", "CYCLE / DEEP, 0.7000, IPM, 0.1000, 0.2000, IPM, 6.0000, 0.1000",
            "GOTO  / 6.0000, 0.0000, 0.1000", "CYCLE / DRILL, 0.5000, IPM, 8.0000, 0.1000", "RAPID", "GOTO  / 6.0000, 0.0000, 1.0000",
            "SPINDL/CCLW, 500", "RAPID", "GOTO  / 7.0000, 0.0000, 0.1000", "CYCLE / TAP, 0.5000, IPM, 8.0000, 0.1000",
            "RAPID", "GOTO  / 7.0000, 0.0000, 1.0000", "END"))
    End Sub

    <Fact>
    Public Sub SpindleStartTakesThePositionFourRecordsAheadOrThreeWithMultaxOn()
        ' The first SPINDL is record 2, and four ahead is record 6, (1,1,1). The second SPINDL is
        ' record 9 with MULTAX on, so three ahead is record 12, (2,2,0.5). After MULTAX/OFF, the
        ' third SPINDL at record 15 takes record 19, (3,3,0.25).
        Assert.Equal(header & "M06 T1(TOOL CHANGE T1)" & vbLf & "G00 G90 G54 X1. Y1. S1000 M3" & vbLf & "G43 H1 Z1. M08" & vbLf &
            toolChange & "M06 T2(TOOL CHANGE T2)" & vbLf & "G00 G90 G54 X2. Y2. S900 M4" & vbLf & "G43 H2 Z0.5 M08" & vbLf &
            toolChange & "M06 T3(TOOL CHANGE T3)" & vbLf & "G00 G90 G54 X3. Y3. S800 M3" & vbLf & "G43 H3 Z0.25 M08" & vbLf &
            " Z0.25 M09" & vbLf & ending,
            Post("LOADTL/1", "SPINDL/CLW , 1000", "RAPID", "COOLNT/FLOOD", "PPRINT/ FIRST",
            "GOTO  / 1.0000, 1.0000, 1.0000", "MULTAX/ON", "LOADTL/2", "SPINDL/CCLW, 900", "RAPID", "COOLNT/FLOOD",
            "GOTO  / 2.0000, 2.0000, 0.5000, 0.0000, 0.0000, 1.0000", "MULTAX/OFF", "LOADTL/3", "SPINDL/CLW , 800", "RAPID",
            "COOLNT/FLOOD", "PPRINT/ THIRD", "GOTO  / 3.0000, 3.0000, 0.2500", "END"))
    End Sub

    <Fact>
    Public Sub CircleRadiusTurnsNegativePastHalfACircle()
        ' The first arc runs from (0,3) round (-1,3) to (-1,4) with K=1, a quarter turn written as
        ' G3 R1. The second runs from (-1,4) round (-1,5) to (0,5) with K=-1, turning clockwise
        ' 270 degrees, so R is written as -1.
        Assert.Equal(header & "G1 X0. Y3. Z0. F10." & vbLf & "G3 X-1. Y4. R1." & vbLf & "G2 X0. Y5. R-1." & vbLf & "G0 Z1." & vbLf &
            "M09" & vbLf & ending,
            Post("FEDRAT/IPM , 10.0000", "GOTO  / 0.0000, 3.0000, 0.0000",
            "CIRCLE/-1.0000, 3.0000, 0.0000, 0.0000, 0.0000, 1.0000, 1.0000", "GOTO  / -1.0000, 4.0000, 0.0000",
            "CIRCLE/ -1.0000, 5.0000, 0.0000, 0.0000, 0.0000, -1.0000, 1.0000", "GOTO  / 0.0000, 5.0000, 0.0000",
            "RAPID", "GOTO  / 0.0000, 5.0000, 1.0000", "END"))
    End Sub

    <Fact>
    Public Sub RoundWritesAPeriodUnderACommaCulture()
        ' The culture is restored in Finally, so the serial tests that follow see the original.
        Dim before = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("1.2346", form.Round(1.23456, 4))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = before
        End Try
    End Sub

    <Fact>
    Public Sub CallArcsTurnByTheirMiddlePoint()
        ' Both arcs have radius 2, the distance from centre (4,6) to start (4,4). The first runs
        ' 270 degrees, past half a circle, so its R is -2; the second runs 90 degrees and gets R2.
        Assert.Equal(header & "G1 X4. Y4. Z0. F10." & vbLf & "G2 X6. Y6. R-2." & vbLf & "G3 X8. Y8. R2." & vbLf & "M09" & vbLf & ending,
            Post(callArcs))
    End Sub
End Class
