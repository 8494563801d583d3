<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CL2GcodeTests
    ''' <summary>
    ''' Each test gets its own random temp folder. The trailing slash is needed because every path
    ''' below is built by plain string concatenation, not Path.Combine.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
    ''' <summary>
    ''' The form reads in.cl from that folder. Post sets no output location of its own; it comes
    ''' from the file-dialog answer, which is why the program appears as part1.nc under folder.
    ''' </summary>
    Private ReadOnly form As New CL2Gcode With {.inFileName = "in.cl", .inPath = folder}

    Public Sub New()
        ' xUnit builds a new instance per test, so each test creates its own folder before in.cl
        ' is written into it.
        Directory.CreateDirectory(folder)
    End Sub

    ''' <summary>Writes the records, numbered, as the CL input and clicks Post Code.</summary>
    Private Function Post(ParamArray records() As String) As List(Of String)
        ' Each record gets a four-digit sequence number and a space, so the first becomes "0001
        ' PARTNO/ TEST".
        File.WriteAllLines(folder & "in.cl", records.Select(Function(r, n) (n + 1).ToString("0000") & " " & r))
        ' Any file dialog the click opens is answered with folder & "part1". The returned list
        ' holds the text of every message box shown.
        Return Answer(Sub() form.bPost_Click(Nothing, EventArgs.Empty), folder & "part1")
    End Function

    Private Function Written() As String
        ' Lines are rejoined with LF so the expected strings compare whatever line ending the form
        ' writes.
        Return String.Join(vbLf, File.ReadAllLines(folder & "part1.nc"))
    End Function

    <Fact>
    Public Sub StartOpensTheWindowWithQuitDisabled()
        ' Quit must be disabled before anything has been posted.
        Assert.Equal("False", Started(Of CL2Gcode)(Function(shown) shown.Controls("bQuit").Enabled.ToString()))
    End Sub

    <Fact>
    Public Sub PostCodeWritesTheChosenFileAndEnablesQuit()
        ' Thirteen records give eight lines. PARTNO, both RAPIDs and FEDRAT write nothing of their
        ' own, and the GOTO after CIRCLE is folded into the arc line.
        Dim messages = Post("PARTNO/ TEST", "LOADTL/1", "SPINDL/CLW , 1200", "RAPID",
                            "GOTO  / 1.0000, 2.0000, 0.5000", "FEDRAT/IPM , 10.0000", "GOTO  / 1.0000, 2.0000, -0.2500",
                            "GOTO  / 3.0000, 2.0000, -0.2500", "CIRCLE/ 3.0000, 3.0000, -0.2500, 0.0000, 0.0000, 1.0000, 1.0000",
                            "GOTO  / 4.0000, 3.0000, -0.2500", "RAPID", "GOTO  / 4.0000, 3.0000, 1.0000", "END")
        ' RAPID makes the following GOTO a G0 and a feed makes it a G1. F is written only on the
        ' first feed move. The arc from (3,2) round centre (3,3) to (4,3) with K=1 becomes G3,
        ' with R taken from the last CIRCLE field.
        Assert.Equal("M06 T1" & vbLf & "M3 S1200" & vbLf & "G0 X1. Y2. Z0.5" & vbLf & "G1 X1. Y2. Z-0.25 F10." & vbLf &
                     "G1 X3. Y2. Z-0.25" & vbLf & "G3 X4. Y3. Z-0.25 R1." & vbLf & "G0 X4. Y3. Z1." & vbLf & "M30", Written())
        ' The single message box reports the output path and the read and written counts traced
        ' above.
        Assert.Equal({folder & "part1.nc Lines read = 13 Lines write = 8"}, messages)
        ' Quit is enabled after a successful post, but it stays disabled when the input is
        ' missing.
        Assert.True(form.Controls("bQuit").Enabled)
    End Sub

    <Fact>
    Public Sub ToolAndSpindleChangesWriteTheirWordsAndMakeFeedRepeat()
        Post("LOADTL/1", "SPINDL/CCLW, 500", "FEDRAT/IPM , 10.0000", "GOTO  / 1.0000, 0.0000, 0.0000",
             "GOTO  / 2.0000, 0.0000, 0.0000", "LOADTL/2", "GOTO  / 3.0000, 0.0000, 0.0000", "SPINDL/CLW , 600",
             "GOTO  / 4.0000, 0.0000, 0.0000", "RAPID", "GOTO  / 4.0000, 0.0000, 1.0000", "END")
        ' After LOADTL/2 and after SPINDL/CLW 600, the next G1 repeats F10. Without such a change,
        ' F is left off, as in "G1 X2.".
        Assert.Equal("M06 T1" & vbLf & "M4 S500" & vbLf & "G1 X1. Y0. Z0. F10." & vbLf & "G1 X2. Y0. Z0." & vbLf &
                     "M06 T2" & vbLf & "G1 X3. Y0. Z0. F10." & vbLf & "M3 S600" & vbLf & "G1 X4. Y0. Z0. F10." & vbLf &
                     "G0 X4. Y0. Z1." & vbLf & "M30", Written())
    End Sub

    <Fact>
    Public Sub CircleEndsAtTheNextRecordAndTurnsByK()
        Post("FEDRAT/IPM , 10.0000", "GOTO  / 4.0000, 0.0000, 0.0000",
             "CIRCLE/ 4.0000, 1.0000, 0.0000, 0.0000, 0.0000, -1.0000, 1.0000", "GOTO  / 5.0000, 1.0000, 0.0000",
             "CIRCLE/ 5.0000, 2.0000, 0.0000, 0.0000, 0.0000, 0.5000, 1.5000", "GOTO  / 5.0000, 3.0000, 0.0000",
             "CIRCLE/ 5.0000, 4.0000, 0.0000, 0.0000, 0.0000, 1.0000, 1.0000", "GOTO  / 5.0000, 5.0000, 0.0000",
             "GOTO  / 6.0000, 5.0000, 0.0000", "END")
        ' Only the sign of K picks the direction: -1 gives G2, while 0.5 and 1 give G3. R comes
        ' from the last field, 1.5 in the second arc. Each arc ends at the following GOTO, which
        ' writes no line itself.
        Assert.Equal("G1 X4. Y0. Z0. F10." & vbLf & "G2 X5. Y1. Z0. R1." & vbLf & "G3 X5. Y3. Z0. R1.5" & vbLf &
                     "G3 X5. Y5. Z0. R1." & vbLf & "G1 X6. Y5. Z0." & vbLf & "M30", Written())
    End Sub

    ''' <summary>
    ''' 1.23456 to four places gives 1.2346. A whole number keeps a trailing point, as in "2.". The
    ''' de-DE case checks that the culture's comma never replaces the point.
    ''' </summary>
    <Theory>
    <InlineData(1.23456, "1.2346", "en-US")>
    <InlineData(2, "2.", "en-US")>
    <InlineData(1.23456, "1.2346", "de-DE")>
    Public Sub RoundsHalfUpAndAlwaysWritesAPoint(value As Double, expected As String, culture As String)
        ' Culture is per thread and is restored in Finally, so later tests, run one at a time by
        ' the assembly attribute, do not inherit it.
        Dim before = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(culture)
        Try
            Assert.Equal(expected, form.Round(value, 4))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = before
        End Try
    End Sub

    <Fact>
    Public Sub MissingInputEndsInTheErrorMessageAndNoGcode()
        ' A folder that does not exist makes reading in.cl fail. Answer gets no file name here, so
        ' any file dialog it meets is cancelled.
        form.inPath = folder & "missing/"
        form.outPath = folder
        form.outFileName = "part1.nc"
        Dim messages = Answer(Sub() form.bPost_Click(Nothing, EventArgs.Empty))
        ' The failure is shown in one message box whose text begins with that phrase and a CRLF.
        Assert.StartsWith("I ran into an error" & vbCrLf, messages.Single())
        Assert.False(File.Exists(folder & "part1.nc"))
        Assert.False(form.Controls("bQuit").Enabled)
    End Sub
End Class
