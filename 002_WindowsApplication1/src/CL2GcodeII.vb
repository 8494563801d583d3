' Converts a cutter-location text file into a G-code program. The post button reads the input
' through a nine-slot look-ahead buffer, passes slot 0 to ParseLine, and writes whatever line
' comes back. ParseLine reads the record's command word and takes one of three paths: it updates
' modal state (feed, rapid, multi-axis), writes tool-change and spindle blocks straight to the
' output, or fills the coordinate fields and calls MakeGcode, which emits only the words that
' differ from the old* copies. Cycles and arcs read ahead: ParseGoto checks the next buffered
' record, the circle and call cases pull more records in, and GetDirection and GetRDirection turn
' the arc geometry into the signs of K and R. All of this works through shared class fields, so
' the reader and writer must be open before ParseLine runs.
Imports System.IO 'Needed for filestreamio 

Public Class CL2GcodeII

#Region "Constant & Variable Declarations"


    ''' <summary>
    ''' DebugOn makes the CALL case dump its arc values to the Debug1 form. Debug2On makes
    ''' GetCommandLine dump the command-line arguments there.
    ''' </summary>
    Public DebugOn As Boolean = False
    Public Debug2On As Boolean = False
    ''' <summary>
    ''' Yes is passed as AddText's line-break flag throughout the debug dumps.
    ''' </summary>
    Public Yes As Boolean = True
    Public No As Boolean = False


    ''' <summary>
    ''' Coordinates and arc values are strings made by Round, so MakeGcode can compare them with the
    ''' old* copies as text and write them unchanged. The S, M, E and C suffixes hold the start,
    ''' middle, end and centre points that the CALL case reads, as DoDebug1 labels them.
    ''' </summary>
    Public X As String
    Public XS As String
    Public XM As String
    Public XC As String
    Public XE As String
    Public Y As String
    Public YS As String
    Public YM As String
    Public YC As String
    Public YE As String
    Public Z As String
    Public ZS As String
    Public ZM As String
    Public ZC As String
    Public ZE As String
    ''' <summary>
    ''' ZD is the cycle depth taken from a cycle record. MakeGcode writes it with a minus sign in
    ''' front.
    ''' </summary>
    Public ZD As String
    Public I As String
    Public J As String
    Public K As String
    Public R As String
    Public F As String
    Public Q As String
    ''' <summary>
    ''' Q1 and Q2 come from a deep-drill cycle record. Only Q2 is written, as the Q word.
    ''' </summary>
    Public Q1 As String
    Public Q2 As String
    ''' <summary>
    ''' XCM and YCM hold the chord midpoint. GetMidPoint sets them and GetDirection reads them
    ''' through GetSagitta.
    ''' </summary>
    Public XCM As String
    Public YCM As String


    ''' <summary>
    ''' These hold the last value written for each word. MakeGcode leaves a word out while it equals
    ''' its old copy. Changing an old copy, as LOADTL and SPINDL do with oldF = "0.", therefore
    ''' forces that word onto the next line.
    ''' </summary>
    Public oldX As String
    Public oldY As String
    Public oldZ As String
    Public oldZD As String
    Public oldI As String
    Public oldJ As String
    Public oldK As String
    Public oldR As String
    Public oldF As String
    Public oldQ As String
    Public oldQ1 As String
    Public oldQ2 As String

    ''' <summary>
    ''' S is the spindle value written as the S word. T is the tool number, also written as the H
    ''' offset number. G is the motion or cycle code written after "G"; it is an Integer, so it
    ''' prints as "G0" or "G1" with no leading zero.
    ''' </summary>
    Public S As Integer
    Public T As Integer
    Public G As Integer

    Public DC As Integer
    ''' <summary>
    ''' oldG starts at 0, so the first rapid writes no G word. The first feed, arc or cycle move
    ''' does write one.
    ''' </summary>
    Public oldG As Integer
    Public oldS As Integer
    Public oldT As Integer
    ''' <summary>
    ''' RLn counts records read and WLn counts lines written; both are shown in the final message
    ''' box. They are tallied by hand at each read and write, so any new WriteLine needs its own WLn
    ''' update.
    ''' </summary>
    Public RLn As Integer = 0
    Public WLn As Integer = 0
    Public CC As Integer = 0
    Public Currentline As Integer = 1
    Public CurrentString As String = ""
    ''' <summary>
    ''' The buffer has nine slots. Slot 0 holds the record being parsed and slots 1 to 8 hold the
    ''' next eight. Every shift moves slot n+1 into slot n and puts the newly read line in slot 8.
    ''' This lets look-ahead code (ParseGoto at slot 1, SPINDL at slots 2 and 3, GOTO at slot 5) see
    ''' records that have not been parsed yet.
    ''' </summary>
    Public LineBuffer(8) As String
    ''' <summary>
    ''' This field's default of 5 decimal places is used by GetDirection and GetRDirection.
    ''' ParseLine and ParseGoto have their own nDigits parameter, which the post button passes as 4.
    ''' </summary>
    Public nDigits As Integer = 5
    Public Svec As Double
    Public Mvec As Double
    Public Evec As Double
    Public Dvec As Double
    ''' <summary>
    ''' CHH, CHX and CHY are chord-height work values. GetChordHeight writes them and DoDebug1 shows
    ''' them.
    ''' </summary>
    Public CHH As Double
    Public CHX As Double
    Public CHY As Double
    ''' <summary>
    ''' These are the point coordinates as numbers. GetDirection and GetRDirection shift them so the
    ''' arc centre sits at the origin.
    ''' </summary>
    Public XSv As Double
    Public YSv As Double
    Public XMv As Double
    Public YMv As Double
    Public XEv As Double
    Public YEv As Double
    Public XCv As Double
    Public YCv As Double
    ''' <summary>
    ''' Ksign is the sign of the triangle area found by GetDirection or GetRDirection. GetRDirection
    ''' resets it to 0 first. GetDirection does not, so a zero area there keeps the previous sign.
    ''' </summary>
    Public Ksign As Integer
    Public CHSign As Integer

    Public JJ As Integer
    Public KK As Integer
    ''' <summary>
    ''' BMaxP counts the buffered records still to parse. It is 8 after the fill and drops by one at
    ''' each drain step.
    ''' </summary>
    Public BP As Integer = 1
    Public BMaxP As Integer = 8
    ''' <summary>
    ''' Direction is 3 for a CLW spindle record and 4 for any other. It is written as the M word of
    ''' the spindle block, and ParseGoto uses it to choose 84 or 74 for tapping.
    ''' </summary>
    Public Direction As Integer

    ''' <summary>
    ''' Gcode holds the line from the last ParseLine call. The post loop writes it only when
    ''' ParseLine returns 1 and the line is not empty.
    ''' </summary>
    Public Gcode As String

    Public WriteCode As Integer
    ''' <summary>
    ''' These are the default file names and folders. The dialogs start in these folders and
    ''' overwrite the values when a file is picked; a cancelled dialog leaves them unchanged. Path
    ''' and name are joined by plain concatenation, so each path must end with a separator.
    ''' </summary>
    Public inFileName As String = "ncvout.cl"
    Public outFileName As String = "Gcode.txt"
    Public inPath As String = "C:\Program Files\procad\Verify\"
    Public outPath As String = "C:\Users\Selledor\Documents\Procad-CL\"
    Public fileReader As System.IO.StreamReader
    Public stringReader As String
    Public stringWriter As String
    ''' <summary>
    ''' Cycle is 1 while the current GOTO belongs to a canned cycle, and it selects MakeGcode's
    ''' cycle branch. Deep selects the deep-drill form within that branch. CycleOn stays 1 from the
    ''' first cycle point until the next regular move, which then gets a G80 prefix. ParseGoto
    ''' clears Cycle, Deep and CycleOff each time it runs.
    ''' </summary>
    Public Cycle As Integer = 0
    Public Deep As Integer = 0
    Public CycleOn As Integer = 0
    Public CycleOff As Integer = 0
    Public LookAhead As Integer = 0
    ''' <summary>
    ''' Each of these flags is set to 1 after its first event: the first tool change, the first
    ''' spindle block, and the program header. Code checks them so the first occurrence is handled
    ''' differently.
    ''' </summary>
    Public FirstTool As Integer = 0
    Public FirstSpindle As Integer = 0
    Public FirstArc As Integer = 0
    Public StartOfProgram As Integer = 0
    Public LastOpp As Integer = 0
    ''' <summary>
    ''' MultiAx is set by MULTAX records, whether ParseLine reads them or AdvanceBuffer skips past
    ''' them. It controls how far SPINDL advances the buffer and where SPINDL's Z value ends.
    ''' </summary>
    Public MultiAx As Boolean = False

    ''' <summary>
    ''' Each modal group field starts at a default G number. Its old copy starts at -1, a value no G
    ''' number takes, so the first comparison against it always differs.
    ''' </summary>
    Public GMove01 As Integer = 0
    Public oldGMove01 As Integer = -1
    Public GPlane02 As Integer = 17
    Public oldGPlane02 As Integer = -1
    Public GAbsInc03 As Integer = 90
    Public oldGAbsInc03 As Integer = -1
    Public GUnits06 As Integer = 20
    Public oldGUnits06 As Integer = -1
    Public GCRC07 As Integer = 40
    Public oldGCRC07 As Integer = -1
    Public GTLC08 As Integer = 49
    Public oldGTLC08 As Integer = -1
    Public GCycle09 As Integer = 80
    Public oldGCycle09 As Integer = -1
    Public GLevel10 As Integer = 99
    Public oldGlevel10 As Integer = -1
    Public GWork14 As Integer = 54
    Public oldGWork14 As Integer = -1

    ''' <summary>
    ''' GM and oldGM are indexed by group number and filled in the Load handler. Every oldGM entry
    ''' is set to -1 there.
    ''' </summary>
    Public GM(15) As Integer
    Public oldGM(15) As Integer

    Public fileWriter As System.IO.StreamWriter

    ''' <summary>
    ''' The save dialog is created once with the form, so a second post starts from the file name
    ''' chosen before.
    ''' </summary>
    Public saveFileDialog1 As New SaveFileDialog
    Public CLLine As String
    Public TempGC As String

    Public DArea As Double

#End Region


    ''' <summary>
    ''' Runs the whole conversion. It picks the output file, opens the input and output, fills the
    ''' buffer, parses every record, drains the buffer, and then writes the fixed program end. Both
    ''' buttons are disabled first, and neither is enabled again afterwards; only Quit is enabled,
    ''' and only on success.
    ''' </summary>
    Public Sub bPost_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bPost.Click

        Me.bPost.Enabled = False
        Me.Button1.Enabled = False
        Me.bPost.Text = "wait"
        Dim c As Integer
        Dim CLLine As String
        Try

            saveFileDialog1.Filter = "NC File|*.nc|Text File|*.txt|CNC File|*.cnc"
            saveFileDialog1.Title = "Save Gcode File"
            saveFileDialog1.AddExtension = True
            saveFileDialog1.DefaultExt = "nc"
            saveFileDialog1.InitialDirectory = outPath

            ' The dialog result is not checked. A cancelled dialog leaves FileName as it was, so
            ' the names already in outPath and outFileName are used.
            saveFileDialog1.ShowDialog()

            ' If the file name is not an empty string open it for saving.  
            If saveFileDialog1.FileName <> "" Then

                ' GetPathPart keeps the trailing separator, so outPath & outFileName rebuilds the
                ' full path.
                outPath = GetPathPart(saveFileDialog1.FileName)
                outFileName = GetFileNamePart(saveFileDialog1.FileName)

            End If

            ' Any earlier output is removed first because the writer below opens in append mode.
            ' File.Delete does nothing when the file does not exist.
            File.Delete(outPath & outFileName)

            ' The reader and writer are class fields because ParseLine, AdvanceBuffer and
            ' MakeGcode read and write through them directly.
            fileReader = My.Computer.FileSystem.OpenTextFileReader(inPath & inFileName)
            fileWriter = My.Computer.FileSystem.OpenTextFileWriter(outPath & outFileName, True)
            ' Create lines in buffer for parsing
            Try
                ' Fills slots 1 to 8; slot 0 stays empty until the first shift. If the file has
                ' fewer than eight records, ReadLine returns Nothing for the remaining slots
                ' instead of raising an error.
                For c = 1 To 8
                    CLLine = fileReader.ReadLine
                    LineBuffer(c) = CLLine
                    BMaxP = c
                Next c
            Catch ex As Exception
                MsgBox("Create 8 Line Buffer, something went wrong in Buffer Input " & vbCrLf & ex.Message)
            End Try
            ' All eight fill reads are counted, even when the file was shorter.
            RLn = RLn + 8


            '...Do on a line by line basis
            Do Until fileReader.EndOfStream
                ' Example: records 1 to 8 sit in slots 1 to 8. Reading record 9 shifts record 1
                ' into slot 0, and ParseLine sees it with records 2 to 9 as look-ahead.
                CLLine = fileReader.ReadLine
                For c = 0 To 7
                    LineBuffer(c) = LineBuffer(c + 1)
                Next c
                LineBuffer(8) = CLLine
                ' The 4 sets the decimal places for every coordinate parsed from this record.
                ' ParseLine may shift the buffer itself (SPINDL, CIRCLE, CALL); records shifted
                ' that way never reach slot 0 in this loop.
                WriteCode = ParseLine(LineBuffer(0), 4)
                RLn = RLn + 1


                If WriteCode = 1 Then
                    ' LOADTL and SPINDL return 1 but clear Gcode after writing their own lines.
                    ' This check keeps those calls from writing blank lines.
                    If Gcode <> "" Then
                        fileWriter.WriteLine(Gcode)
                        WLn = WLn + 1
                    End If
                End If
            Loop

            '...At the end of the program write all the lines in the buffer
            '   This should be a null in CL9 and Delcam, This was because Verico doen't give you CL lines
            Do Until LineBuffer(1) = ""
                ' Draining parses the records still in the buffer, all of them in a file of eight
                ' lines or fewer, and stops when the next record is empty. Nothing compares
                ' equal to "", so the Nothing read past the end of the file also ends it. Records
                ' after a blank line among the last eight are not parsed.
                For c = 0 To 7
                    LineBuffer(c) = LineBuffer(c + 1)
                Next c
                LineBuffer(8) = ""
                ' Each drain step feeds an empty record in at slot 8 and parses the record now in
                ' slot 0, the same way as the main loop.
                BMaxP = BMaxP - 1
                WriteCode = ParseLine(LineBuffer(0), 4)
                If WriteCode = 1 Then
                    If Gcode <> "" Then
                        fileWriter.WriteLine(Gcode)
                        WLn = WLn + 1
                    End If
                End If

            Loop

            ' The first closing line adds a Z word only when the current Z differs from the last Z
            ' written, and always ends with M09.
            TempGC = ""
            '...Lets get that tool out of the machine
            If oldZ <> Z Then
                TempGC = TempGC & " Z" & Z & " M09"
                oldZ = Z
            Else
                TempGC = TempGC & "M09"
            End If
            fileWriter.WriteLine(TempGC)
            ' The rest of the ending is fixed text: Z and Y home moves, M30, two comment lines,
            ' and a closing percent sign that matches the one in MakeGcode's header.
            fileWriter.WriteLine("G91 G28 Z0. M05")
            fileWriter.WriteLine("G28 Y0.")
            fileWriter.WriteLine("M30")
            fileWriter.WriteLine("(CREATED WITH CL2GCODE BY PELDERIX)")
            fileWriter.WriteLine("( COPYRIGHT PELDERIX 2018 VERSION " & Application.ProductVersion & " )")
            fileWriter.WriteLine("%")
            WLn = WLn + 6

            fileReader.Close() 'the file after reading so it frees up system resources
            fileWriter.Close()
            Me.bQuit.Enabled = True
            Me.bPost.Text = "Done"

            MsgBox(outPath & outFileName & " Lines read = " & RLn & " Lines write = " & WLn)

        Catch ex As Exception
            ' Closes what was opened, so the files are free and what was written is kept.
            If fileReader IsNot Nothing Then fileReader.Close()
            If fileWriter IsNot Nothing Then fileWriter.Close()
            MsgBox("I ran into an error " & vbCrLf & ex.Message)
        End Try


    End Sub

    '       -- Function to Advance one record  -- parse create buffer

    Public Function AdvanceBuffer(ByVal Badv As Integer) As Integer

        ' Shifts the buffer forward by Badv records, reading one new line per step, so the records
        ' that pass through slot 0 are skipped instead of parsed. Each skipped record is still
        ' checked for MULTAX so the multi-axis state follows it. The function always returns 1. An
        ' error only shows a message box and leaves the buffer where it stopped. At the end of the
        ' file ReadLine gives Nothing, and that fills slot 8.
        Dim Gmessage As String
        Dim Temp2 As String
        Dim Temp1 As String
        Dim SpacePosition As Integer

        Try

            For n As Integer = 1 To Badv

                stringReader = fileReader.ReadLine

                For Xb = 0 To 7
                    LineBuffer(Xb) = LineBuffer(Xb + 1)
                Next Xb
                LineBuffer(8) = stringReader
                RLn = RLn + 1

                Temp1 = LineBuffer(0)
                SpacePosition = InStr(Temp1, " ")
                ' The text after the first space is the record body. Its first six characters name
                ' the command, the same way ParseLine reads it.
                Temp2 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - SpacePosition)
                Gmessage = UCase(Trim(Microsoft.VisualBasic.Left(Temp2, 6)))
                Select Case Gmessage
                    Case "MULTAX"
                        ' Reads up to four characters from position 8 of the body, after the
                        ' six-letter word and one more character. Any value other than ON turns
                        ' the mode off.
                        Gmessage = Trim(UCase(Mid(Temp2, 8, 4)))
                        If Gmessage = "ON" Then
                            MultiAx = True
                        Else
                            MultiAx = False
                        End If
                End Select


            Next n

        Catch ex As Exception
            MsgBox("I ran into an error while advancing the buffer " & vbCrLf & ex.Message)
        End Try
        Return (1)

    End Function
    ''' <summary>
    ''' Handles the record in CLLine according to its command word, and returns 1 when the post loop
    ''' should write Gcode. MULTAX, RAPID and FEDRAT only change state for later moves. LOADTL and
    ''' SPINDL write their own lines through fileWriter. GOTO, CIRCLE and CALL fill the coordinate
    ''' fields and build one line with MakeGcode. Any other word returns 0. Several cases shift the
    ''' shared buffer, so after a call slot 0 can hold a later record than the one passed in.
    ''' </summary>
    Private Function ParseLine(ByVal CLLine As String, ByVal nDigits As Integer)

        Dim Gmessage As String
        Dim MultiA As String
        Dim Temp1 As String
        Dim Temp2 As String
        Dim SpacePosition As Integer
        Dim CommaPosition As Integer
        Dim C1 As Integer

        ParseLine = 0
        ' A record with no space gives InStr 0, and the whole record is then taken as the body.
        SpacePosition = InStr(CLLine, " ")
        Temp2 = Microsoft.VisualBasic.Right(CLLine, Len(CLLine) - SpacePosition)
        ' The first six characters are trimmed, so shorter words such as GOTO and CALL still match
        ' their cases.
        Gmessage = UCase(Trim(Microsoft.VisualBasic.Left(Temp2, 6)))

        Select Case Gmessage

            Case "MULTAX"                   'Get Multi Axis state
                MultiA = Trim(UCase(Mid(Temp2, 8, 4)))
                If MultiA = "ON" Then
                    MultiAx = True
                Else
                    MultiAx = False
                End If

            Case "LOADTL"                   'Change tools
                ' The tool number is read from body position 8 to the end. Val stops at the first
                ' character that cannot be part of a number.
                T = Val(Mid(Temp2, 8, (Len(Temp2) - 7)))
                ParseLine = 1
                ' On the first tool record the program header is written here, so it comes before
                ' the first tool change. The line MakeGcode returns is then replaced below.
                If StartOfProgram = 0 Then
                    Gcode = MakeGcode()
                End If

                ' For the first tool, only the change line is written. For every later tool, M09,
                ' a Z home line and M01 are written before the change line.
                If FirstTool = 0 Then
                    Gcode = "M06 T" & T & "(TOOL CHANGE T" & T & ")"
                    fileWriter.WriteLine(Gcode)
                    WLn = WLn + 1
                Else
                    Gcode = "M09"
                    fileWriter.WriteLine(Gcode)
                    WLn = WLn + 1
                    Gcode = "G00 G91 G28 Z0. M19"
                    fileWriter.WriteLine(Gcode)
                    WLn = WLn + 1
                    Gcode = "M01"
                    fileWriter.WriteLine(Gcode)
                    WLn = WLn + 1

                    Gcode = "M06 T" & T & "(TOOL CHANGE T" & T & ")"
                    fileWriter.WriteLine(Gcode)
                    WLn = WLn + 1
                End If

                FirstTool = 1
                Gcode = ""
                ' Resetting oldF makes the first feed move after the change carry an F word, even
                ' if the feed value has not changed.
                oldF = "0."

            Case "SPINDL"                     'Turn spindle ON  

                MultiA = Trim(UCase(Mid(Temp2, 8, 4)))
                If MultiA = "CLW" Then
                    Direction = 3
                Else
                    Direction = 4
                End If
                CommaPosition = InStr(Temp2, ",")
                ' The speed is the text after the first comma of the body. With no comma,
                ' CommaPosition is 0 and the whole body is read; Val returns 0 because the body
                ' starts with letters.
                S = Val(UCase(Mid(Temp2, CommaPosition + 1, Len(Temp2) - (CommaPosition - 1))))
                ParseLine = 1
                ' The positioning record is found by look-ahead. If slot 3 lacks CYCLE, the buffer
                ' moves on four records (three for a later spindle in multi-axis mode), the record
                ' now in slot 0 is used, and the records skipped over are never parsed. If slot 3
                ' holds CYCLE, slot 2 is read in place and stays in the buffer, to be parsed as a
                ' GOTO later.
                If FirstSpindle = 0 Then
                    CC = InStr(LineBuffer(3), "CYCLE")
                    If CC = 0 Then
                        AdvanceBuffer(4)
                        CLLine = LineBuffer(0)
                    Else
                        CLLine = LineBuffer(2)
                    End If
                Else
                    CC = InStr(LineBuffer(3), "CYCLE")
                    If CC = 0 Then
                        If MultiAx = True Then
                            AdvanceBuffer(3)
                        Else
                            AdvanceBuffer(4)
                        End If
                        CLLine = LineBuffer(0)

                    Else
                        CLLine = LineBuffer(2)

                    End If

                End If

                SpacePosition = InStr(CLLine, " ")
                Temp2 = Microsoft.VisualBasic.Right(CLLine, Len(CLLine) - SpacePosition)
                ' Drops eight more body characters, then splits X, Y and Z on commas.
                Temp1 = Microsoft.VisualBasic.Right(Temp2, Len(Temp2) - 8)
                CommaPosition = InStr(Temp1, ",")
                X = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                CommaPosition = InStr(Temp1, ",")
                Y = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                CommaPosition = InStr(Temp1, ",")

                ' Multi-axis GOTO records carry more values after Z, so Z stops at the next comma.
                ' Otherwise the rest of the body is Z.
                If MultiAx = True Then
                    Z = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Else
                    Z = Round(Val(Temp1), nDigits)
                End If


                ' Both branches write the same two lines. The first is a rapid to X and Y with S
                ' and the M word from Direction; the second is a G43 line with H equal to the tool
                ' number, the Z value and M08. The old copies of X, Y and Z are not updated here,
                ' so the next MakeGcode line writes them again.
                If FirstSpindle = 0 Then

                    Gcode = "G00 G90 G54 X" & X & " Y" & Y & " S" & S & " M" & Direction
                    oldF = "0."
                    fileWriter.WriteLine(Gcode)
                    WLn = WLn + 1
                    Gcode = "G43 H" & T & " Z" & Z & " M08"
                    fileWriter.WriteLine(Gcode)
                    WLn = WLn + 1
                Else
                    Gcode = "G00 G90 G54 X" & X & " Y" & Y & " S" & S & " M" & Direction
                    oldF = "0."
                    fileWriter.WriteLine(Gcode)
                    WLn = WLn + 1
                    Gcode = "G43 H" & T & " Z" & Z & " M08"
                    fileWriter.WriteLine(Gcode)
                    WLn = WLn + 1
                End If
                oldF = "0."
                FirstSpindle = 1
                Gcode = ""

            ' RAPID and FEDRAT only set G (and F for FEDRAT); the change appears on the next GOTO
            ' through MakeGcode. Both cases clear FirstArc.
            Case "RAPID"                   'G00, G53
                G = 0
                ParseLine = 0
                FirstArc = 0
            Case "FEDRAT"                  'Feed rate
                G = 1
                ' The feed is read from body position 13 to the end.
                F = Round(Val(UCase(Mid(Temp2, 13, Len(Temp2) - 12))), nDigits)
                ParseLine = 0
                FirstArc = 0
            ' The GOTO is dropped when slot 5 holds CYCLE / OFF. Otherwise ParseGoto fills X, Y, Z
            ' and any cycle values, and it returns 0 when the next record turns a cycle off. The
            ' multi-axis and plain branches do the same work. MakeGcode reads Cycle and Deep
            ' itself, so every inner path makes the same call.
            Case "GOTO"
                If MultiAx = True Then
                    ParseLine = 0
                    LookAhead = InStr(LineBuffer(5), "CYCLE / OFF")
                    If LookAhead = 0 Then
                        If ParseGoto(CLLine, nDigits) = 1 Then
                            ParseLine = 1
                            If Cycle = 0 Then
                                Gcode = MakeGcode()
                            Else
                                If Deep = 0 Then
                                    Gcode = MakeGcode()
                                Else
                                    Gcode = MakeGcode()
                                End If
                            End If
                        End If
                    End If
                End If

                If MultiAx = False Then
                    ParseLine = 0
                    LookAhead = InStr(LineBuffer(5), "CYCLE / OFF")
                    If LookAhead = 0 Then
                        If ParseGoto(CLLine, nDigits) = 1 Then
                            ParseLine = 1
                            If Cycle = 0 Then
                                Gcode = MakeGcode()
                            Else
                                If Deep = 0 Then
                                    Gcode = MakeGcode()
                                Else
                                    Gcode = MakeGcode()
                                End If
                            End If
                        End If
                    End If
                End If

            Case "CIRCLE"              'G02, G03 XC , YC, ZC, I , J, K, R, S, E, TA, TB
                ' Drops seven body characters, then reads centre X, Y and Z, then I, J, K, and
                ' finally the radius. Each value is rounded to nDigits.
                Temp1 = Microsoft.VisualBasic.Right(Temp2, Len(Temp2) - 7)
                CommaPosition = InStr(Temp1, ",")
                XC = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                CommaPosition = InStr(Temp1, ",")
                YC = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                CommaPosition = InStr(Temp1, ",")
                ZC = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                CommaPosition = InStr(Temp1, ",")
                I = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                CommaPosition = InStr(Temp1, ",")
                J = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                CommaPosition = InStr(Temp1, ",")
                K = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                CommaPosition = InStr(Temp1, ",")
                R = Round(Val(Temp1), nDigits)


                ' The end point is the record that follows the circle record. One shift plus a
                ' direct read brings it into slot 0 here, which consumes it: the post loop will
                ' not parse it again as a GOTO.
                For C1 = 0 To 7
                    LineBuffer(C1) = LineBuffer(C1 + 1)
                Next C1
                Try
                    LineBuffer(8) = fileReader.ReadLine
                Catch ex As Exception
                    MsgBox("I ran into an error" & vbCrLf & ex.Message)
                End Try

                CLLine = LineBuffer(0)
                RLn = RLn + 1
                SpacePosition = InStr(CLLine, " ")
                Temp2 = Microsoft.VisualBasic.Right(CLLine, Len(CLLine) - SpacePosition)
                Gmessage = UCase(Trim(Microsoft.VisualBasic.Left(Temp2, 6)))
                Temp1 = Microsoft.VisualBasic.Right(Temp2, Len(Temp2) - 8)
                CommaPosition = InStr(Temp1, ",")
                X = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                CommaPosition = InStr(Temp1, ",")
                Y = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                CommaPosition = InStr(Temp1, ",")
                Z = Round(Val(Temp1), nDigits)

                ' The start point is oldX, oldY, the last position written. GetRDirection compares
                ' the turn from start to end about the centre with the sign of K, and returns R
                ' negated when the two match.
                R = GetRDirection(oldX, oldY, X, Y, XC, YC, R)

                ParseLine = 1
                ' K is a rounded string such as "1." or "-1.", and its sign sets the direction. A K
                ' of 0 leaves G unchanged.
                If Val(K) > 0 Then
                    G = 3 'CW
                End If
                If Val(K) < 0 Then
                    G = 2 'CCW
                End If
                Gcode = MakeGcode()
                FirstArc = 1

            ' Multi-axis arc. Skips two records, then reads four consecutive records as the start,
            ' middle, end and centre points. Each point record drops its first 20 characters, and
            ' after each comma nine more characters are skipped before the next value.
            Case "CALL"               'Multiaxis Mill Cycle G05
                AdvanceBuffer(2)
                Temp2 = LineBuffer(0)
                Temp1 = Microsoft.VisualBasic.Right(Temp2, Len(Temp2) - 20)
                CommaPosition = InStr(Temp1, ",")
                XS = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - (CommaPosition + 9))
                CommaPosition = InStr(Temp1, ",")
                YS = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - (CommaPosition + 9))
                CommaPosition = InStr(Temp1, ",")
                ZS = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)

                AdvanceBuffer(1)
                Temp2 = LineBuffer(0)
                Temp1 = Microsoft.VisualBasic.Right(Temp2, Len(Temp2) - 20)
                CommaPosition = InStr(Temp1, ",")

                XM = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - (CommaPosition + 9))
                CommaPosition = InStr(Temp1, ",")
                YM = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - (CommaPosition + 9))
                CommaPosition = InStr(Temp1, ",")
                ZM = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)

                AdvanceBuffer(1)
                Temp2 = LineBuffer(0)
                Temp1 = Microsoft.VisualBasic.Right(Temp2, Len(Temp2) - 20)
                CommaPosition = InStr(Temp1, ",")

                XE = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - (CommaPosition + 9))
                CommaPosition = InStr(Temp1, ",")
                YE = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - (CommaPosition + 9))
                CommaPosition = InStr(Temp1, ",")
                ZE = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)

                AdvanceBuffer(1)
                Temp2 = LineBuffer(0)
                Temp1 = Microsoft.VisualBasic.Right(Temp2, Len(Temp2) - 20)
                CommaPosition = InStr(Temp1, ",")

                XC = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - (CommaPosition + 9))
                CommaPosition = InStr(Temp1, ",")
                YC = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - (CommaPosition + 9))
                CommaPosition = InStr(Temp1, ",")
                ZC = Round(Val(Temp1), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)

                ' The radius is the centre-to-start distance in the XY plane. VB converts the
                ' numeric strings to numbers for this arithmetic. The end point becomes the target
                ' of the move.
                R = Math.Sqrt(((XC - XS) * (XC - XS)) + ((YC - YS) * (YC - YS)))
                R = Round(R, nDigits)

                X = XE
                Y = YE
                Z = ZE

                DC = Math.Sqrt(((XE - XS) * (XE - XS)) + ((YE - YS) * (YE - YS)))

                K = ((XS - XC) * (YE - YC)) - ((YS - YC) * (XE - XC))

                If K > 0 Then
                    K = 1
                Else
                    K = -1
                End If

                ' GetDirection returns 1 or -1 from the turn of start, middle and end. It may also
                ' make R negative when the middle point lies further from the chord midpoint than
                ' R. Example: centre (0,0), start (1,0), middle (0.707,0.707) and end (0,1) give a
                ' positive area, so K = 1 and G = 3.
                K = GetDirection(XS, YS, XM, YM, XE, YE, XC, YC)
                ParseLine = 1
                If K = 1 Then
                    G = 3 'CW
                End If
                If K = -1 Then
                    G = 2 'CCW
                End If
                Gcode = MakeGcode()
                If DebugOn = True Then DoDebug1()
                FirstArc = 1

            Case Else
                ParseLine = 0
        End Select

        If WLn > 7 Then
            WLn = WLn
        End If

        Return ParseLine

    End Function


    ''' <summary>
    ''' Reads X, Y and Z from a GOTO record, then checks the next record (slot 1) for cycle
    ''' settings. It returns 1 for a plain move or a cycle point. It returns 0 when the next record
    ''' contains OFF or the record is not a GOTO. Cycle, Deep and CycleOff are cleared on entry, so
    ''' they describe only this point.
    ''' </summary>
    Public Function ParseGoto(ByVal CLLine As String, ByVal nDigits As Integer)
        '...Lets parse this record
        Cycle = 0
        Deep = 0
        CycleOff = 0
        Dim Temp1 As String
        Dim Temp2 As String
        Dim Gmessage As String
        Dim SpacePosition As Integer
        Dim CommaPosition As Integer

        ParseGoto = 0

        'Remove Extra code
        SpacePosition = InStr(CLLine, " ")
        Temp2 = Microsoft.VisualBasic.Right(CLLine, Len(CLLine) - SpacePosition)


        Gmessage = UCase(Trim(Microsoft.VisualBasic.Left(Temp2, 6)))
        Select Case Gmessage
            Case "GOTO"
                'Parse X,Y, Z R F I J 
                If G = 0 Then

                Else
                    G = 1
                End If

                Temp1 = Microsoft.VisualBasic.Right(Temp2, Len(Temp2) - 8)
                CommaPosition = InStr(Temp1, ",")
                X = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                CommaPosition = InStr(Temp1, ",")
                Y = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                CommaPosition = InStr(Temp1, ",")
                Z = Round(Val(Temp1), nDigits)

                ' These checks look only at slot 1. InStr returns a position, so any non-zero
                ' value means the word is present.
                LookAhead = InStr(LineBuffer(1), "CYCLE")
                Deep = InStr(LineBuffer(1), "DEEP")
                CycleOff = InStr(LineBuffer(1), "OFF")
                If CycleOff = 0 Then
                    If LookAhead = 0 Then
                        ParseGoto = 1
                        ' Jumps to the label at the end of the function, skipping the cycle
                        ' parsing.
                        GoTo 5
                    Else
                        ' CycleOn marks that a cycle has started, so the first later regular move
                        ' gets G80.
                        CycleOn = 1
                        FirstArc = 0
                    End If

                    ' The cycle record is split like a GOTO: the body loses its first eight
                    ' characters, and its first value is skipped.
                    SpacePosition = InStr(LineBuffer(1), " ")
                    Temp2 = Microsoft.VisualBasic.Right(LineBuffer(1), Len(LineBuffer(1)) - SpacePosition)
                    Temp1 = Microsoft.VisualBasic.Right(Temp2, Len(Temp2) - 8)
                    CommaPosition = InStr(Temp1, ",")
                    Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                    ' For a plain cycle the values come in this order: depth, one skipped value,
                    ' feed, then R as the last value.
                    If Deep = 0 Then 'No Depth modifier
                        CommaPosition = InStr(Temp1, ",")
                        ZD = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                        Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                        CommaPosition = InStr(Temp1, ",")
                        Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                        CommaPosition = InStr(Temp1, ",")
                        F = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                        Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                        CommaPosition = InStr(Temp1, ",")
                        R = Round(Val(Temp1), nDigits)
                        ' The cycle code defaults to 81. Each keyword test that matches overrides
                        ' the earlier ones, so the last match wins. Example: a TAP record gives 84
                        ' after a CLW spindle and 74 otherwise; BORE and REAM both give 85.
                        Cycle = 1
                        G = 81
                        If Not (InStr(LineBuffer(1), "DRILL") = 0) Then
                            G = 81
                        End If
                        If Not (InStr(LineBuffer(1), "FACE") = 0) Then
                            G = 82
                        End If
                        If Not (InStr(LineBuffer(1), "TAP") = 0) Then
                            If Direction = 3 Then
                                G = 84
                            Else
                                G = 74
                            End If
                        End If
                        If Not (InStr(LineBuffer(1), "BORE") = 0) Then
                            G = 85
                        End If
                        If Not (InStr(LineBuffer(1), "REAM") = 0) Then
                            G = 85
                        End If
                        ParseGoto = 1

                    Else



                        ' For a deep drill the values come in this order: depth, a skipped value,
                        ' Q1, Q2, another skipped value, feed, then R. G becomes 83 whatever other
                        ' keywords the record holds.
                        CommaPosition = InStr(Temp1, ",")
                        ZD = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                        Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                        CommaPosition = InStr(Temp1, ",")
                        Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                        CommaPosition = InStr(Temp1, ",")
                        Q1 = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                        Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                        CommaPosition = InStr(Temp1, ",")
                        Q2 = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                        Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                        CommaPosition = InStr(Temp1, ",")
                        Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                        CommaPosition = InStr(Temp1, ",")
                        F = Round(Val(Microsoft.VisualBasic.Left(Temp1, CommaPosition - 1)), nDigits)
                        Temp1 = Microsoft.VisualBasic.Right(Temp1, Len(Temp1) - CommaPosition)
                        CommaPosition = InStr(Temp1, ",")
                        R = Round(Val(Temp1), nDigits)
                        Cycle = 1
                        G = 83
                        ParseGoto = 1
                    End If
                End If
        End Select
5:

    End Function
    ''' <summary>
    ''' Builds one output line from the current fields. A word is written only when its value
    ''' differs from its old copy, and that copy is then updated. The first call also writes the
    ''' program header directly to the file. Example: after a line holding X1. Y2., a move to X1.
    ''' Y3. gives just "Y3.".
    ''' </summary>
    Public Function MakeGcode() As String

        MakeGcode = ""

        MakeGcode = ""
        If StartOfProgram = 0 Then
            MakeGcode = "%" & vbCrLf & "O1234"
            fileWriter.WriteLine(MakeGcode)
            WLn = WLn + 2
            MakeGcode = "G00 G17 G20 G40 G49 G80 G90 G94 G98"
            fileWriter.WriteLine(MakeGcode)
            WLn = WLn + 1
            MakeGcode = "G52 X0. Y0."
            fileWriter.WriteLine(MakeGcode)
            WLn = WLn + 1
            MakeGcode = "G00 G28 G91 Z0."
            fileWriter.WriteLine(MakeGcode)
            WLn = WLn + 1
            MakeGcode = ""
            StartOfProgram = 1
        End If

        ' In the arc block the G word is added only when oldG is not 0. When oldG is 0, the
        ' regular block below adds it instead, because oldG still differs from G at that point.
        ' Every arc line carries R.
        If G = 2 Or G = 3 Then
            If oldG <> 0 Then
                MakeGcode = MakeGcode & " G" & G
                oldG = G
            End If
            If oldX <> X Then
                MakeGcode = MakeGcode & " X" & X
                oldX = X
            End If

            If oldY <> Y Then
                MakeGcode = MakeGcode & " Y" & Y
                oldY = Y
            End If

            If oldZ <> Z Then
                MakeGcode = MakeGcode & " Z" & Z
                oldZ = Z
            End If

            If R = R Then
                MakeGcode = MakeGcode & " R" & R
                oldR = R
            End If

            If oldF <> F Then
                MakeGcode = MakeGcode & " F" & F
                oldF = F
            End If
        End If

        'REGULAR MOVES
        If Cycle = 0 Then
            ' For an arc, X, Y, Z and F are already updated by this point, so this block adds at
            ' most the G word.
            If oldG <> G Then
                MakeGcode = MakeGcode & " G" & G
                oldG = G
            End If

            If oldX <> X Then
                MakeGcode = MakeGcode & " X" & X
                oldX = X
            End If

            If oldY <> Y Then
                MakeGcode = MakeGcode & " Y" & Y
                oldY = Y
            End If

            If oldZ <> Z Then
                MakeGcode = MakeGcode & " Z" & Z
                oldZ = Z
            End If

            ' Rapids carry no F. The feed is written on the first non-rapid line whose F differs
            ' from the last F written.
            If G <> 0 Then
                If oldF <> F Then
                    MakeGcode = MakeGcode & " F" & F
                    oldF = F
                End If
            End If

            ' This is the first regular move after a cycle. G80 goes in front, and a Z word is
            ' added if the line has none. Example: " G0 X2." becomes "G80 G0 X2. Z" followed by
            ' the current Z.
            If CycleOn = 1 Then
                MakeGcode = "G80" & MakeGcode
                CycleOn = 0
                If InStr(MakeGcode, "Z") = 0 Then
                    MakeGcode = MakeGcode & " Z" & Z
                    oldZ = Z
                End If
            End If
        Else
            'CYCLE MOVEMENT
            'Z, F, I, J R

            'G83 X100. Y10. Z-25. Q2.5 R2. F10.


            'G82 X100. Y10. Z-25. R2. P1000 F10. (Opens up Dwell Feature)
            'G84 X100. Y10. Z-25. R2. F10.
            'G85 X100. Y10. Z-25. R2. F10.

            If Deep = 0 Then

                ' Cycle lines carry G plus G99 when the code changes, then X, Y, the depth and R.
                ' The depth is written as "Z-" & ZD, so a stored ZD of 0.5 prints as Z-0.5.
                If oldG <> G Then
                    MakeGcode = MakeGcode & " G" & G & " G99"
                    oldG = G
                End If

                If oldX <> X Then
                    MakeGcode = MakeGcode & " X" & X
                    oldX = X
                End If

                If oldY <> Y Then
                    MakeGcode = MakeGcode & " Y" & Y
                    oldY = Y
                End If

                If oldZD <> ZD Then
                    MakeGcode = MakeGcode & " Z-" & ZD
                    oldZD = ZD
                End If

                If oldR <> R Then
                    MakeGcode = MakeGcode & " R" & R
                    oldR = R
                End If

            Else
                '...Deep Drill

                If oldG <> G Then
                    MakeGcode = MakeGcode & " G" & G & " G99"
                    oldG = G
                End If

                If oldX <> X Then
                    MakeGcode = MakeGcode & " X" & X
                    oldX = X
                End If

                If oldY <> Y Then
                    MakeGcode = MakeGcode & " Y" & Y
                    oldY = Y
                End If

                If oldZD <> ZD Then
                    MakeGcode = MakeGcode & " Z-" & ZD
                    oldZD = ZD
                End If

                ' The deep-drill form adds Q2 as the Q word, before R.
                If oldQ2 <> Q2 Then
                    MakeGcode = MakeGcode & " Q" & Q2
                    oldQ2 = Q2
                End If


                If oldR <> R Then
                    MakeGcode = MakeGcode & " R" & R
                    oldR = R
                End If

            End If

            ' Cycle lines add F under the same rule as regular moves.
            If G <> 0 Then
                If oldF <> F Then
                    MakeGcode = MakeGcode & " F" & F
                    oldF = F
                End If
            End If


        End If


        ' LTrim removes the space before the first word. An empty result means nothing changed,
        ' and the post loop skips it.
        Return (LTrim(MakeGcode))

    End Function

    Public Function Round(ByVal nn As Double, ByVal nDigits As Integer) As String
        ' Rounds half up to nDigits places and returns a string that always contains a period.
        ' Examples: 1.23456 with 4 gives "1.2346", and 2 gives "2.". -1.25 with 1 gives "-1.2",
        ' because Int rounds toward negative infinity. The decimal point is a period in every
        ' culture.
        Dim result As String
        result = (Int(nn * 10 ^ nDigits + 0.5) / 10 ^ nDigits).ToString(Globalization.CultureInfo.InvariantCulture)
        If InStr(result, ".") = 0 Then result = result & "."
        Return result

    End Function

    Private Sub bQuit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bQuit.Click
        Me.Close()
    End Sub
    '************************************************************************
    '*************************  Chnage File Name   **************************
    '************************************************************************
    '************************************************************************
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        ' Lets the user choose the input file. The choice updates inPath and inFileName, which the
        ' post button reads, and the label shows the name. A cancelled dialog keeps the previous
        ' file.
        Dim openFileDialog1 As New OpenFileDialog


        openFileDialog1.Filter = "CL File|*.cl"
        openFileDialog1.Title = "Open CL File"
        openFileDialog1.AddExtension = True
        openFileDialog1.DefaultExt = "cl"
        openFileDialog1.InitialDirectory = inPath

        openFileDialog1.ShowDialog()

        ' If the file name is not an empty string use it for reading.  
        If openFileDialog1.FileName <> "" Then

            inPath = GetPathPart(openFileDialog1.FileName)
            inFileName = GetFileNamePart(openFileDialog1.FileName)

        End If
        lFname.Text = inFileName
        Me.Refresh()

    End Sub
    '************************************************************************
    '******************  Get Filename & Path from Choose File  **************
    '************************************************************************
    '************************************************************************
    Private Function GetFileNamePart(ByRef aFilename As String)
        ' Returns the text after the last directory separator ("\" on Windows, "/" under Mono on
        ' Linux), so "C:\a\b.cl" gives "b.cl". With no separator the whole name comes back.
        Dim newString As String = aFilename
        Dim TheLength As Integer
        Dim TheStart As Integer

        TheLength = Len(newString)
        TheStart = InStrRev(newString, IO.Path.DirectorySeparatorChar)

        If TheStart Then
            newString = Mid(newString, (TheStart + 1), (TheLength - TheStart))
        End If
        GetFileNamePart = newString
    End Function

    Private Function GetPathPart(ByRef aFilename As String)
        ' Keeps the trailing directory separator, so "C:\a\b.cl" gives "C:\a\" and path and file
        ' name join by plain concatenation. With no separator the whole name comes back as the path.
        Dim newString As String = aFilename
        Dim TheLength As Integer
        Dim TheStart As Integer

        TheLength = Len(newString)
        TheStart = InStrRev(newString, IO.Path.DirectorySeparatorChar)

        If TheStart Then
            newString = Mid(newString, 1, TheStart)
        End If
        GetPathPart = newString
    End Function


    Public Function GetSign(ByVal Number As Integer) As Integer
        ' Returns -1 for negative numbers and 1 for zero and positives. The parameter is an
        ' Integer, so a Double argument such as CHH is rounded to a whole number first: -0.3
        ' becomes 0 and gives 1.
        GetSign = 1
        If Number < 0 Then
            GetSign = -1
        Else
            GetSign = 1
        End If

        Return GetSign

    End Function

    Public Function GetChordHeight(ByVal XSv, ByVal YSv, ByVal XMv, ByVal YMv, ByVal XEv, ByVal YEv, ByVal XCv, ByVal YCv, _
                                   ByVal R) As Double

        ' Measures the distance from the chord midpoint (halfway between start and end) to the
        ' arc's middle point, rounds it to six places, and negates it when it exceeds R. Example:
        ' start (1,0), end (0,1) and middle (0.707,0.707) about the origin give a midpoint of
        ' (0.5,0.5) and a height of about 0.293.
        GetChordHeight = 0.0
        CHX = (XSv + XEv) / 2
        CHY = (YSv + YEv) / 2
        CHH = Math.Sqrt(((CHX - XMv) * (CHX - XMv)) + ((CHY - YMv) * (CHY - YMv)))
        ' Round returns a string, which is converted back to Double when assigned here.
        CHH = Round(CHH, 6)
        If CHH > R Then
            CHH = CHH * -1
        End If
        GetChordHeight = CHH
        Return GetChordHeight

    End Function

    'Chord Height & Vector Cross need start/mid/end/center
    Public Function GetDirection(ByRef XS As String, ByVal YS As String, ByVal XM As String, ByVal YM As String, ByVal XE As String, ByVal YE As String, _
                                              ByVal XC As String, ByVal YC As String) As Integer
        ' Moves all points so the centre sits at the origin, then takes the signed area of the
        ' triangle start, middle, end; the area is positive when the three points turn
        ' counterclockwise. That sign is returned through Ksign. It also finds the sagitta, the
        ' distance from the chord midpoint to the middle point, and negates the field R when the
        ' sagitta exceeds R. The shared work fields are left set for DoDebug1.
        GetDirection = 1
        XCv = Val(XC)
        YCv = Val(YC)
        XSv = Val(XS) - XCv
        YSv = Val(YS) - YCv
        XMv = Val(XM) - XCv
        YMv = Val(YM) - YCv
        XEv = Val(XE) - XCv
        YEv = Val(YE) - YCv

        XCv = 0
        YCv = 0
        CHH = GetChordHeight(XSv, YSv, XMv, YMv, XEv, YEv, XCv, YCv, R)
        CHSign = GetSign(CHH)
        DArea = Area(XSv, YSv, XMv, YMv, XEv, YEv)

        If DArea < 0 Then
            Ksign = -1
        End If

        If DArea > 0 Then
            Ksign = 1
        End If

        I = GetMidPoint(XSv, YSv, XEv, YEv)

        I = Round(GetSagitta(XCM, YCM, XMv, YMv), 6)
        ' Example: with radius 1, start (1,0), middle (-0.707,0.707) and end (0,-1), the chord
        ' midpoint is (0.5,-0.5) and the sagitta about 1.707, so R becomes -1. For the quarter arc
        ' ending at (0,1) the sagitta is about 0.293 and R stays positive. The negated R uses the
        ' field nDigits, 5.
        If Val(I) > Val(R) Then
            R = Round(Val(R) * -1, nDigits)
        End If

        Return Ksign

    End Function

    Public Function GetRDirection(ByRef XS As String, ByVal YS As String, _
                                   ByVal XE As String, ByVal YE As String, _
                                              ByVal XC As String, ByVal YC As String, ByVal R As String) As String

        ' Chooses the sign of R for a CIRCLE record from the start, end and centre. Area(centre,
        ' end, start) equals half the cross product of end and start, so it is negative when the
        ' short turn from start to end runs counterclockwise. Example: start (1,0) and end (0,1)
        ' give -0.5, so Ksign is -1. A K of -1 then matches, and R is returned negated; a K of 1
        ' returns R unchanged. Collinear points give Ksign 0, which matches only a zero K.
        GetRDirection = R
        XCv = Val(XC)
        YCv = Val(YC)
        XSv = Val(XS) - XCv
        YSv = Val(YS) - YCv
        XMv = Val(XM) - XCv
        YMv = Val(YM) - YCv
        XEv = Val(XE) - XCv
        YEv = Val(YE) - YCv

        XCv = 0
        YCv = 0


        DArea = Area(XCv, YCv, XEv, YEv, XSv, YSv)

        Ksign = 0

        If DArea < 0 Then
            Ksign = -1
        End If

        If DArea > 0 Then
            Ksign = 1
        End If

        If Ksign = Math.Sign(Val(K)) Then
            ' The negated R is rounded with the field nDigits (5), not the 4 passed to ParseLine.
            GetRDirection = Round(Val(R) * -1, nDigits)
        End If
        If Not (Ksign = Math.Sign(Val(K))) Then
            GetRDirection = R
        End If


        Return GetRDirection

    End Function





    Public Function Area(ByVal P1x, ByVal P1y, ByVal P2x, ByVal P2y, ByVal Ox, ByVal Oy) As Double

        ' Computes half the shoelace sum for the triangle P1, P2, O. The result is signed:
        ' positive when the points run counterclockwise, 0 when they lie on a line. Example:
        ' (1,0), (0.707,0.707) and (0,1) give about 0.207.
        Area = (((P1x * P2y) + (P2x * Oy) + (Ox * P1y)) - ((P1y * P2x) + (P2y * Ox) + (Oy * P1x))) / 2
        Return Area

    End Function
    Public Function GetSagitta(ByVal XCM, _
                               ByVal YCM, _
                               ByVal XM, _
                               ByVal YM)

        ' Returns the straight-line distance between the two points. GetDirection passes the chord
        ' midpoint and the arc's middle point, so the result is the sagitta.
        GetSagitta = Math.Sqrt(((XM - XCM) ^ 2) + ((YM - YCM) ^ 2))
        Return (GetSagitta)

    End Function

    Public Function GetMidPoint(ByRef XS, _
                                ByVal YS, _
                                ByVal XE, _
                                ByVal YE)
        ' Stores the midpoint of start and end in the XCM and YCM fields instead of returning it.
        ' The return value is always 1.
        XCM = (XS + XE) / 2
        YCM = (YS + YE) / 2

        Return (1)

    End Function
    Public Sub DoDebug1()
        ' Appends the last CALL arc's values to the Debug1 text box and then shows the form. The
        ' values are the raw and centred points, the area, the chord midpoint, the sagitta, I,
        ' Ksign, K and the G-code line.
        AddText("Real Values", Yes)

        AddText("X Values S,M,E,C ", Yes)
        AddText(XS, Yes)
        AddText(XM, Yes)
        AddText(XE, Yes)
        AddText(XC, Yes)

        AddText("Y Values S,M,E,C ", Yes)
        AddText(YS, Yes)
        AddText(YM, Yes)
        AddText(YE, Yes)
        AddText(YC, Yes)


        AddText("", Yes)

        AddText("Normalized Values", Yes)

        AddText("X Values S,M,E,C ", Yes)
        AddText(XSv, Yes)
        AddText(XMv, Yes)
        AddText(XEv, Yes)
        AddText(XCv, Yes)

        AddText("Y Values S,M,E,C ", Yes)
        AddText(YSv, Yes)
        AddText(YMv, Yes)
        AddText(YEv, Yes)
        AddText(YCv, Yes)
        AddText("", Yes)


        AddText("DArea, CHMx, CHMy ", Yes)
        AddText(DArea & ", " & XCM & ", " & YCM, Yes)
        AddText("Sagita, I, KSign, K-Direction ", Yes)

        AddText(CHH & ", " & I & ", " & Ksign & ", " & K, Yes)
        AddText(Gcode, Yes)

        AddText("", Yes)
        AddText("", Yes)
        If Debug1.Visible = False Then Debug1.Visible = True
    End Sub


    Public Function AddText(ByVal TS As String, Optional ByVal CR As Boolean = True)
        ' Appends TS to the debug text box, adding a line break when CR is True. The whole text is
        ' reassigned on each call.
        If CR = True Then Debug1.tb_Debug1.Text = Debug1.tb_Debug1.Text & TS & vbCrLf Else Debug1.tb_Debug1.Text = Debug1.tb_Debug1.Text & TS

        Return 1
    End Function

    Public Function GetQuad(ByRef ArcPoint) As Object

        ' Sets ArcPoint.Q to the quadrant of (x, Y), numbered 1 to 4 counterclockwise starting
        ' from +x,+y, and returns it. Points on an axis go to the quadrant on the >= side: (0,-1)
        ' gives 4, (-1,0) gives 2 and (0,0) gives 1. ArcPoint is late-bound, so any object with x,
        ' Y and Q members works.
        GetQuad = 1

        If (ArcPoint.x >= 0 And ArcPoint.Y >= 0) Then
            ArcPoint.Q = 1
            GetQuad = 1
        End If

        If (ArcPoint.x < 0 And ArcPoint.Y >= 0) Then
            ArcPoint.Q = 2
            GetQuad = 2
        End If

        If (ArcPoint.x < 0 And ArcPoint.Y < 0) Then
            ArcPoint.Q = 3
            GetQuad = 3
        End If

        If (ArcPoint.x >= 0 And ArcPoint.Y < 0) Then
            ArcPoint.Q = 4
            GetQuad = 4
        End If

        Return GetQuad

    End Function
    Private Sub CL2GcodeII_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' On load, shows the version label and the current input name, fills GM, sets every oldGM
        ' entry to -1, and then reads the command line.
        Label1.Text = Chr(169) & " PELDERIX 2018 Version " & Application.ProductVersion
        lFname.Text = inFileName
        ' GM index n holds the same default as the group field whose name ends in n; for example
        ' GM(2) = 17, like GPlane02. Indexes 0 and 15 have no matching field.
        GM(0) = 52
        GM(1) = 0
        GM(2) = 17
        GM(3) = 90

        GM(6) = 20
        GM(7) = 40
        GM(8) = 49
        GM(9) = 80
        GM(10) = 99
        GM(14) = 54
        GM(15) = 64


        For c As Integer = 0 To 15
            oldGM(c) = -1
        Next
        GetCommandLine()
    End Sub
    ''' <summary>
    ''' These properties are Shared, so the arguments are stored once for the class rather than per
    ''' form.
    ''' </summary>
    Public Shared Property CmdLine As String()
    Public Shared Property numA As Integer
    Public Sub GetCommandLine()
        ' Environment.GetCommandLineArgs puts the program path first, before the arguments.
        CmdLine = Environment.GetCommandLineArgs()

        If Debug2On = True Then DoDebug2()

    End Sub
    Public Sub DoDebug2()
        ' Writes every entry of CmdLine between ### lines into the debug box, then shows the form.
        AddText("###", Yes)
        numA = CmdLine.Count
        For N As Integer = 0 To numA - 1
            AddText(CmdLine(N), Yes)
        Next
        AddText("###", Yes)
        If Debug1.Visible = False Then Debug1.Visible = True
        Return
    End Sub

End Class
