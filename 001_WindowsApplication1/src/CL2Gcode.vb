' Converts a cutter-location text file into a G-code program. bPost_Click streams records from
' inPath & inFileName through the nine-slot LineBuffer, and ParseLine turns the record in slot 0
' into one G-code line or none, which is written to the file picked in a save dialog. ParseLine
' keeps modal state across calls in class fields: G holds the motion mode, F the latest feed and
' oldF the feed last written, so a feed word appears only when it changes. A CIRCLE record reaches
' past its own slot, shifting LineBuffer and reading a further line so that the next record
' supplies the arc endpoint. Round formats every coordinate and feed, and GetPathPart and
' GetFileNamePart split the chosen path into outPath and outFileName.
Imports System.IO

Public Class CL2Gcode
    Public X As String
    Public Y As String
    Public Z As String
    Public I As String
    Public J As String
    Public K As String
    Public R As String
    Public F As String
    ''' <summary>
    ''' Feed text last written. LOADTL and SPINDL reset it to "0." so the next feed move repeats its
    ''' F word, unless that feed also rounds to "0.".
    ''' </summary>
    Public oldF As String
    ''' <summary>
    ''' Counts records passed to ParseLine plus each arc endpoint record that CIRCLE consumes.
    ''' </summary>
    Public RLn As Integer = 0
    Public WLn As Integer = 1
    Public Currentline As Integer = 1
    Public CurrentString As String = ""
    ''' <summary>
    ''' Slots 0 to 8: slot 0 is the record being parsed and slots 1 to 8 hold the next eight, which
    ''' the CIRCLE branch relies on when it shifts the buffer itself.
    ''' </summary>
    Public LineBuffer(8) As String
    Public BP As Integer = 1
    Public BMaxP As Integer = 8
    Public S As Integer
    Public T As Integer
    ''' <summary>
    ''' Motion mode: 0 after RAPID until a FEDRAT, 1 after FEDRAT, 2 or 3 after an arc; GOTO turns
    ''' any nonzero value back to 1.
    ''' </summary>
    Public G As Integer
    Public Direction As Integer
    Public Gcode As String
    Public WriteCode As Integer
    Public inFileName As String = "ncvout.cl"
    Public outFileName As String = "Gcode.txt"
    Public inPath As String = "C:\Program Files\procad\Verify\"
    Public outPath As String = "C:\Users\Selledor\Documents\Procad-CL\"
    Public fileReader As System.IO.StreamReader
    Public stringReader As String
    Public stringWriter As String

    Public Sub bPost_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bPost.Click
        Dim l As String
        Dim fws As System.IO.StreamWriter

        ' bPost is enabled again only after an error, so each session posts once. bQuit is enabled
        ' only after a complete post.
        bPost.Enabled = False
        bPost.Text = "wait"
        Dim Gfilename As New SaveFileDialog
        Try
            Gfilename.Filter = "NC File|*.nc|Text File|*.txt|CNC File|*.cnc"
            Gfilename.Title = "Save Gcode File"
            Gfilename.AddExtension = True
            Gfilename.DefaultExt = "nc"
            Gfilename.InitialDirectory = outPath
            Gfilename.ShowDialog()
            ' A cancelled dialog leaves FileName empty, so the previous outPath and outFileName
            ' are kept and the post still goes ahead.
            If Gfilename.FileName <> "" Then
                outPath = GetPathPart(Gfilename.FileName)    '^ gets the directory from user
                outFileName = GetFileNamePart(Gfilename.FileName)    '<- gets the filename from the dialog bo
            End If
            ' File.Delete raises no error for a missing file, and because the writer below
            ' appends, this delete is what makes each post start from an empty file.
            File.Delete(outPath & outFileName)
            fileReader = My.Computer.FileSystem.OpenTextFileReader(inPath & inFileName)
            fws = My.Computer.FileSystem.OpenTextFileWriter(outPath & outFileName, True)
            Try

                ' ReadLine returns Nothing past end of file rather than throwing, so a file
                ' shorter than eight records leaves the remaining slots Nothing.
                For bc As Integer = 1 To 8
                    l = fileReader.ReadLine
                    LineBuffer(bc) = l
                    BMaxP = bc
                Next
            Catch ex As Exception
                MsgBox("something wnet wrong in Buffer Input")
            End Try
            ' Each pass reads one record, shifts the window left and parses the record that lands
            ' in slot 0, the one read eight passes earlier. A CIRCLE parse reads one more record
            ' itself, so the stream position may have moved by two before EndOfStream is checked
            ' again.
            Do Until fileReader.EndOfStream = True
                l = fileReader.ReadLine()
                For c As Integer = 0 To 7
                    LineBuffer(c) = LineBuffer(c + 1)
                Next
                LineBuffer(8) = l
                ' nDigits is 4, so every coordinate and feed is rounded to four decimals.
                WriteCode = ParseLine(LineBuffer(0), 4)
                If WriteCode = 1 Then
                    fws.WriteLine(Gcode)
                    WLn = WLn + 1
                End If
            Loop
            ' Drains the lookahead once the file is exhausted, and with eight records or fewer it
            ' parses them all here. It stops when the next slot equals "", which includes Nothing,
            ' so a blank record also ends the drain.
            Do Until LineBuffer(1) = ""
                For c As Integer = 0 To 7
                    LineBuffer(c) = LineBuffer(c + 1)
                Next
                LineBuffer(8) = ""
                BMaxP = BMaxP - 1
                WriteCode = ParseLine(LineBuffer(0), 4)

                If WriteCode = 1 Then
                    fws.WriteLine(Gcode)

                    WLn = WLn + 1
                End If
            Loop
            ' M30 is always appended and is not counted in the loops; WLn starts at 1 for it.
            fws.WriteLine("M30")
            fileReader.Close()
            fws.Close()
            bQuit.Enabled = True
            bPost.Text = "Done"
            MsgBox(outPath & outFileName & " Lines read = " & RLn & " Lines write = " & WLn)
        Catch ex As Exception
            ' Closes what was opened, so the files are free, and lets the user post again.
            If fileReader IsNot Nothing Then fileReader.Close()
            If fws IsNot Nothing Then fws.Close()
            bPost.Enabled = True
            bPost.Text = "Post Code"
            MsgBox("I ran into an error" + vbCrLf + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns 1 when Gcode holds a line to write and 0 otherwise. The record is cut at its first
    ''' space and the command is the next six characters, trimmed and upper-cased; Trim strips only
    ''' spaces, so GOTO or RAPID match only when padded with spaces to six characters.
    ''' </summary>
    Private Function ParseLine(ByVal CLLine As String, ByVal nDigits As Integer)
        Dim LineCommand As String
        Dim LineData As String
        Dim CommaPos, SpacePos As Integer
        RLn = RLn + 1
        SpacePos = InStr(CLLine, " ")
        LineData = Microsoft.VisualBasic.Right(CLLine, Len(CLLine) - SpacePos)
        LineCommand = UCase(Trim(Microsoft.VisualBasic.Left(LineData, 6)))
        Select Case LineCommand
            Case "LOADTL"
                ' The tool number is Val of everything from the eighth character, so "LOADTL/3"
                ' gives "M06 T3".
                T = Val(Microsoft.VisualBasic.Mid(LineData, 8, Len(LineData) - 7))
                ParseLine = 1
                Gcode = "M06 T" & T
                oldF = "0."
            Case "SPINDL"
                Dim Direction1 As String
                ' Characters 8 to 11 are compared, after trimming, with "CLW"; anything else,
                ' blank included, selects M4.
                Direction1 = Trim(UCase(Microsoft.VisualBasic.Mid(LineData, 8, 4)))
                If Direction1 = "CLW" Then
                    Direction = 3
                Else
                    Direction = 4
                End If

                ' Val of the text from character 13 on; if it does not start with a number,
                ' leading spaces aside, S is 0.
                S = Val((UCase(Microsoft.VisualBasic.Mid(LineData, 13, Len(LineData) - 12))))
                ParseLine = 1
                Gcode = "M" & Direction & " S" & S
                oldF = "0."

            Case "RAPID"
                ' Writes nothing: the rapid move comes from the following GOTO, and G stays 0 for
                ' every later GOTO until a FEDRAT.
                G = 0
                ParseLine = 0
            Case "FEDRAT"
                G = 1
                ' Writes nothing; the stored feed appears on the next feed GOTO or arc.
                F = Round(Val(UCase(Microsoft.VisualBasic.Mid(LineData, 13, Len(LineData) - 12))), nDigits)
                ParseLine = 0
            Case "GOTO"
                Dim LD As String
                ' The first eight characters are dropped, so for "GOTO  / 1.5,2,-3" LD is
                ' "1.5,2,-3" and, with G at 1, this yields "G1 X1.5 Y2. Z-3.".
                LD = Microsoft.VisualBasic.Right(LineData, Len(LineData) - 8)
                CommaPos = InStr(LD, ",")
                ' X ends at the first comma and Y at the second; Z is Val of the rest, which stops
                ' at any further comma. With fewer than two commas Left gets a negative length and
                ' throws, ending the post through bPost_Click's handler.
                X = Round(Val(Microsoft.VisualBasic.Left(LD, CommaPos - 1)), nDigits)
                LD = Microsoft.VisualBasic.Right(LD, Len(LD) - CommaPos)
                CommaPos = InStr(LD, ",")
                Y = Round(Val(Microsoft.VisualBasic.Left(LD, CommaPos - 1)), nDigits)
                LD = Microsoft.VisualBasic.Right(LD, Len(LD) - CommaPos)
                CommaPos = InStr(LD, ",")
                Z = Round(Val(LD), nDigits)
                ParseLine = 1
                If G <> 0 Then
                    G = 1
                End If
                Gcode = "G" & G & " X" & X & " Y" & Y & " Z" & Z
                ' The feed is added only in G1 and only when its rounded text differs from oldF,
                ' so "250." after "250." is dropped.
                If G = 1 Then
                    If oldF <> F Then
                        Gcode = Gcode & " F" & F
                        oldF = F
                    End If
                End If
            Case "CIRCLE"
                Dim LD As String
                ' Reads seven comma-separated values in order, X, Y, Z, I, J, K and R, with R
                ' taken as Val of whatever remains.
                LD = Microsoft.VisualBasic.Right(LineData, Len(LineData) - 8)
                CommaPos = InStr(LD, ",")
                X = Round(Val(Microsoft.VisualBasic.Left(LD, CommaPos - 1)), nDigits)
                LD = Microsoft.VisualBasic.Right(LD, Len(LD) - CommaPos)
                CommaPos = InStr(LD, ",")
                Y = Round(Val(Microsoft.VisualBasic.Left(LD, CommaPos - 1)), nDigits)
                LD = Microsoft.VisualBasic.Right(LD, Len(LD) - CommaPos)
                CommaPos = InStr(LD, ",")
                Z = Round(Val(Microsoft.VisualBasic.Left(LD, CommaPos - 1)), nDigits)
                LD = Microsoft.VisualBasic.Right(LD, Len(LD) - CommaPos)
                CommaPos = InStr(LD, ",")
                I = Round(Val(Microsoft.VisualBasic.Left(LD, CommaPos - 1)), nDigits)
                LD = Microsoft.VisualBasic.Right(LD, Len(LD) - CommaPos)
                CommaPos = InStr(LD, ",")
                J = Round(Val(Microsoft.VisualBasic.Left(LD, CommaPos - 1)), nDigits)
                LD = Microsoft.VisualBasic.Right(LD, Len(LD) - CommaPos)
                CommaPos = InStr(LD, ",")
                K = Round(Val(Microsoft.VisualBasic.Left(LD, CommaPos - 1)), nDigits)
                LD = Microsoft.VisualBasic.Right(LD, Len(LD) - CommaPos)
                CommaPos = InStr(LD, ",")
                R = Round(Val(LD), nDigits)

                ' The record after CIRCLE becomes the arc endpoint: the buffer is shifted and
                ' refilled here, so the caller's next shift moves past the endpoint and it never
                ' gets a parse of its own. Past end of file ReadLine gives Nothing, leaving slot 8
                ' empty so the drain loop can stop.
                For c As Integer = 0 To 7
                    LineBuffer(c) = LineBuffer(c + 1)
                Next
                Try
                    LineBuffer(8) = fileReader.ReadLine
                Catch ex As Exception
                    MsgBox("I ran into an error" + vbCrLf + ex.Message)
                End Try
                CLLine = LineBuffer(0)
                RLn = RLn + 1


                ' The endpoint record is split exactly like a GOTO, without checking its command
                ' word.
                SpacePos = InStr(CLLine, " ")
                LineData = Microsoft.VisualBasic.Right(CLLine, Len(CLLine) - SpacePos)
                LineCommand = UCase(Trim(Microsoft.VisualBasic.Left(LineData, 6)))

                LD = Microsoft.VisualBasic.Right(LineData, Len(LineData) - 8)

                CommaPos = InStr(LD, ",")
                X = Round(Val(Microsoft.VisualBasic.Left(LD, CommaPos - 1)), nDigits)
                LD = Microsoft.VisualBasic.Right(LD, Len(LD) - CommaPos)
                CommaPos = InStr(LD, ",")
                Y = Round(Val(Microsoft.VisualBasic.Left(LD, CommaPos - 1)), nDigits)
                LD = Microsoft.VisualBasic.Right(LD, Len(LD) - CommaPos)
                CommaPos = InStr(LD, ",")
                Z = Round(Val(LD), nDigits)

                ParseLine = 1
                ' Only the sign of K sets the arc direction; K = 0 leaves G unchanged. The endpoint
                ' overwrites the center X, Y and Z, so only R reaches the output.
                If Val(K) > 0 Then G = 3
                If Val(K) < 0 Then G = 2

                Gcode = "G" & G & " X" & X & " Y" & Y & " Z" & Z & " R" & R

                ' Unlike GOTO, an arc adds F whenever the feed differs from oldF, whatever the
                ' mode.
                If oldF <> F Then
                    Gcode = Gcode & " F" & F
                    oldF = F
                End If


            Case Else
                ' Any other command, or a blank record, produces no output.
                ParseLine = 0
        End Select

    End Function
    ''' <summary>
    ''' Rounds half up by flooring, and the result always contains a decimal point, a period in
    ''' every culture. For example, 1.23456 at 4 digits gives 12345.6 + 0.5, floored to 12346, so
    ''' "1.2346"; 2 gives "2.".
    ''' </summary>
    Public Function Round(ByVal nn As Double, ByVal nDigits As Integer) As String


        Dim result As String
        ' Int floors, so halves of negative numbers round toward positive infinity: -2.5 at 0
        ' digits gives -2.5 + 0.5 = -2, so "-2.".
        result = (Int(nn * (10 ^ nDigits) + 0.5) / (10 ^ nDigits)).ToString(Globalization.CultureInfo.InvariantCulture)
        If InStr(result, ".") = 0 Then result = result & "."
        Round = result
    End Function

    Private Sub bQuit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bQuit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Lets the user pick the output location before posting; bPost_Click shows the same dialog
    ''' again, and cancelling it there keeps the choice made here.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Gfilename As New SaveFileDialog
        Gfilename.Filter = "NC File|*.nc|Text File|*.txt|CNC File|*.cnc"
        Gfilename.Title = "Save Gcode File"
        Gfilename.AddExtension = True
        Gfilename.DefaultExt = "nc"
        Gfilename.InitialDirectory = outPath
        Gfilename.ShowDialog()
        If Gfilename.FileName <> "" Then
            outPath = GetPathPart(Gfilename.FileName)    '^ gets the directory from user
            outFileName = GetFileNamePart(Gfilename.FileName)    '<- gets the filename from the dialog bo
        End If

    End Sub

    ''' <summary>
    ''' Returns the text after the last directory separator ("\" on Windows, "/" under Mono on
    ''' Linux), or the whole name if there is none. "C:\cnc\part.nc" gives "part.nc".
    ''' </summary>
    Private Function GetFileNamePart(ByRef aFilename As String)
        Dim FileName As String
        Dim filenamepos As Integer
        Dim nameLength As Integer


        FileName = (aFilename)
        nameLength = Len(FileName)


        filenamepos = InStrRev(FileName, IO.Path.DirectorySeparatorChar)
        If filenamepos <> 0 Then
            ' The length nameLength - filenamepos takes exactly the characters after the
            ' separator, so a name ending in a separator gives an empty string.
            FileName = Microsoft.VisualBasic.Mid(FileName, filenamepos + 1, nameLength - filenamepos)
        End If

        Return (FileName)
    End Function

    ''' <summary>
    ''' Keeps the trailing directory separator so that outPath &amp; outFileName forms a full path.
    ''' "C:\cnc\part.nc" gives "C:\cnc\".
    ''' </summary>
    Private Function GetPathPart(ByRef aFilename As String)
        Dim FilePath As String
        Dim Pathpos As Integer
        Dim pathLength As Integer
        FilePath = aFilename
        pathLength = Len(FilePath)

        Pathpos = InStrRev(FilePath, IO.Path.DirectorySeparatorChar)
        If Pathpos <> 0 Then
            FilePath = Microsoft.VisualBasic.Mid(FilePath, 1, Pathpos)
        End If
        Return FilePath
    End Function

End Class
