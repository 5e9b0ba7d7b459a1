' Converts a binary time-series file and its accompanying text log into a fixed-layout ".m2t" text
' file, driven from the command line. Main builds the .bin, .log and .err paths next to the
' executable from the first argument and parses the switches. It then calls ReadLogFile, which
' loads every log line into Form1's List1 and derives the output name and a copy destination.
' WriteTOXSWAFile reads List1 back as its only source of log data, so it must run after
' ReadLogFile. It writes a header and an application table, then appends dated records from the
' .bin file, each formatted by ConvertJulianDate. Failures add a timestamped line to the .err file
' and make Main return -1; success returns 1.
Imports System.IO

Module Module1

    ''' <summary>
    ''' Exit code is 1 on success and -1 on failure. With no arguments, cmdArgs(0) throws before
    ''' errormessage is set, so the outer handler returns -1 without writing anything.
    ''' </summary>
    Function Main(ByVal cmdArgs As String()) As Integer
        Dim copy_m2tfile As Boolean
        Dim frm As Form1

        frm = New Form1

        Dim errormessage As String = ""
        Dim i As Integer
        Dim logfilename As String = ""
        Dim M2T_filename As String = ""
        ' Number of calendar years, counted from the first year in the .bin file, whose records
        ' are left out of the output; /W replaces it.
        Dim YearsToSkip As Integer = 6
        Dim filecopy As String = ""

        Try

            Dim binfilename As String = My.Application.Info.DirectoryPath & "\" & cmdArgs(0)
            ' Each path swaps the ".bin" text of the first argument, so that argument is expected
            ' to carry that extension.
            errormessage = My.Application.Info.DirectoryPath & "\" & Replace(cmdArgs(0), ".bin", ".err")
            logfilename = My.Application.Info.DirectoryPath & "\" & Replace(cmdArgs(0), ".bin", ".log")
            ' Only a starting value: ReadLogFile clears this ByRef name and sets it again from the
            ' log's Run line.
            M2T_filename = My.Application.Info.DirectoryPath & "\" & Replace(cmdArgs(0), ".bin", ".m2t")

            If My.Computer.FileSystem.FileExists(binfilename) = False Then
                My.Computer.FileSystem.WriteAllText(errormessage, Now & " M2T.exe File not found: " & binfilename & vbCrLf, True)
                Return -1
            End If

            'Reading the arguments
            Try
                For i = 1 To cmdArgs.Length - 1
                    ' Switches are matched on their first two characters, case-insensitively.
                    ' "/W8" sets 8 years to skip, and a non-numeric /W value makes CInt throw,
                    ' which returns -1. Unknown switches are only logged, and parsing goes on.
                    Select Case UCase(Left(cmdArgs(i), 2))
                        Case "/W"
                            YearsToSkip = CInt(Mid(cmdArgs(i), 3))
                        Case "/C"
                            copy_m2tfile = True
                        Case Else
                            My.Computer.FileSystem.WriteAllText(errormessage, Now & " M2T.exe Unknown argument: " & cmdArgs(i) & vbCrLf, True)
                    End Select
                Next
            Catch ex As Exception
                My.Computer.FileSystem.WriteAllText(errormessage, Now & " M2T.exe An error occured: " & ex.Message & vbCrLf, True)
                Return -1
            End Try

            'Reading the logfile and storing the results in frm.List1()
            Try
                ' ReadLogFile returns False exactly when no Run line set the name, so on False the
                ' inner length check always holds.
                If ReadLogFile(logfilename, frm, M2T_filename, filecopy) = False Then
                    If Len(M2T_filename) = 0 Then
                        My.Computer.FileSystem.WriteAllText(errormessage, Now & " M2T.exe The name of the m2t file could not be determined. Check the log file" & vbCrLf, True)
                        Return -1
                    End If
                End If
            Catch ex As Exception
                My.Computer.FileSystem.WriteAllText(errormessage, Now & " M2T.exe An error occured when reading the log file: " & ex.Message & vbCrLf, True)
                Return -1
            End Try

            'Writing the TOXSWA file
            Try
                WriteTOXSWAFile(M2T_filename, frm, binfilename, YearsToSkip)
            Catch ex As Exception
                My.Computer.FileSystem.WriteAllText(errormessage, Now & " M2T.exe An error occured: " & ex.Message & vbCrLf, True)
                Return -1
            End Try

            'When needed copying the m2t file
            Try
                If copy_m2tfile = True Then
                    ' Copies the file into the folder of the path read from the log's Output line,
                    ' keeping its file name and overwriting any existing copy. A failure here is
                    ' logged, but Main still returns 1.
                    My.Computer.FileSystem.CopyFile(M2T_filename, System.IO.Path.GetDirectoryName(filecopy) & "\" & Path.GetFileName(M2T_filename), True)
                End If
            Catch ex As Exception
                My.Computer.FileSystem.WriteAllText(errormessage, Now & " M2T.exe An error occured when reading copying the m2t file: " & ex.Message, True)
            End Try

        Catch ex As Exception
            ' With no arguments there is no .bin name, hence no .err file to write to.
            If Len(errormessage) > 0 Then My.Computer.FileSystem.WriteAllText(errormessage, Now & " M2T.exe An error occured: " & ex.Message, True)
            Return -1
        End Try

        Return 1

    End Function

    ''' <summary>
    ''' Reads the log line by line and matches each line on fixed prefixes, taking its value from a
    ''' fixed character offset. It returns True only if a Run line gave the output file name. It
    ''' also fills filecopy from the Output line. Right and Left throw on a line shorter than its
    ''' offset, and Main catches that.
    ''' </summary>
    Private Function ReadLogFile(ByVal filename As String, ByVal frm As Form1, ByRef ToxswaFileName As String, ByRef filecopy As String) As Boolean
        ' Program opens MACRO log file and writes following to listbox "List1"

        'Scenario number
        'Scenario type (D3, D4 or other)
        'Crop type
        'Simulation number (concerning scenarios with multiple simulations -> Save the last simulation for each scenario for use in TOXSWA)
        'Application date
        'Application rate
        'Total amount of pesticide applied (sum of day applications) - multiply by 0.1 to convert from g/ha to  mg/m2
        'Start date and period of simulation (simulation years)

        Dim dose As Single
        Dim appl_text As String
        Dim index As Short
        Dim n As Integer
        Dim recover_type As String = ""

        ' Cleared first so that an empty name at the end means no Run line was seen.
        ToxswaFileName = ""

        n = FreeFile()     ' Obtain next free file handle.
        FileOpen(n, filename, OpenMode.Input)

        Dim AMOUNT_cmpd As Integer = 0
        Dim comp As String
        Dim endmas_gewas As String
        Dim scenario As String
        Dim weg As Integer
        Dim en_wel As String
        Dim sim_nr As String
        Dim wh_sim_nr As String
        Dim m_inter As Integer
        Dim line_in As String

        Do While Not EOF(n)
            line_in = LineInput(n)
            ' Every line is kept in file order, because WriteTOXSWAFile finds its data by position
            ' within this list.
            frm.List1.Items.Add(line_in) 'Here we store all information in the List (frm.List()) on Form1

            If Left(line_in, 8) = "Compound" Then
                comp = Right(line_in, Len(line_in) - 11)
            End If
            If Left(line_in, 4) = "Crop" Then
                endmas_gewas = Right(line_in, Len(line_in) - 7)
            End If
            If Left(line_in, 7) = "Type of" Then
                ' The suffix is used only when a later Run line builds the name, so the "Type of"
                ' line must come before it.
                If InStr(LCase(line_in), "parent") > 0 Then
                    recover_type = "_p"
                Else
                    recover_type = "_m"
                End If
            End If
            If Left(line_in, 8) = "Scenario" Then
                scenario = Right(line_in, Len(line_in) - 11)
            End If

            'Returns if 'surface water' or 'groundwater'
            If Left(line_in, 13) = "Surface water" Then
                weg = 0
                en_wel = Left(line_in, 13)
            End If
            If Left(line_in, 3) = "Run" Then
                ' The run number is zero-padded to five characters: "12" gives "macro00012_p.m2t".
                ' Numbers of more than five characters are used unpadded. A later Run line
                ' replaces an earlier name.
                sim_nr = Trim(Right(line_in, Len(line_in) - 9))
                wh_sim_nr = ""
                If Len(sim_nr) = 5 Then
                    wh_sim_nr = ""
                ElseIf Len(sim_nr) = 4 Then
                    wh_sim_nr = "0"
                ElseIf Len(sim_nr) = 3 Then
                    wh_sim_nr = "00"
                ElseIf Len(sim_nr) = 2 Then
                    wh_sim_nr = "000"
                ElseIf Len(sim_nr) = 1 Then
                    wh_sim_nr = "0000"
                End If
                ToxswaFileName = My.Application.Info.DirectoryPath & "\macro" & wh_sim_nr & sim_nr & recover_type & ".m2t"
            End If
            If Left(line_in, 11) = "Groundwater" Then
                weg = 1
                en_wel = Left(line_in, 11)
            End If

            If Left(line_in, 11) = "Application" Then
                appl_text = Right(line_in, Len(line_in) - 16)
                ' The dose is the number before "g/ha". If a line starting "Application" has no
                ' "g/ha", index is 0 and Left(…, -1) throws.
                index = InStr(appl_text, "g/ha")

                dose = CSng(Left(appl_text, index - 1))
                ' The running total is an Integer, so each added dose*0.1 is rounded: 25 g/ha adds
                ' 2.5, which rounds to 2 (banker's rounding).
                AMOUNT_cmpd = AMOUNT_cmpd + dose * 0.1
            End If


            ' Needed when you want to add the simulation period to your TOXSWA input file
            If Left(line_in, 10) = "Simulation" Then
                ' weg keeps the value set by the last Surface water or Groundwater line before
                ' this one, and is 0 if neither has appeared.
                If weg = 1 Then
                    '/////////////////////////////////////////////////////////////////////////////////
                    'for "groundwater" simulation period is: from (dd/mm/jaar) to (dd/mm/jaar), hence
                    '/////////////////////////////////////////////////////////////////////////////////
                    en_wel = Trim(Right(line_in, 10))
                    ' The last ten characters of the Simulation line decide the mode: "every year"
                    ' gives 0, "other year" gives 1, and anything else gives 2.
                    If en_wel = "every year" Then
                        m_inter = 0
                    ElseIf en_wel = "other year" Then
                        m_inter = 1
                    Else
                        m_inter = 2
                    End If
                Else
                    '///////////////////////////////////////////////////////////////////////////////////////////////
                    'for "surface water" simulation period is: for (days), on (dd mm yyyy) to (dd mm yyyy), hence
                    '///////////////////////////////////////////////////////////////////////////////////////////////
                    m_inter = 0
                End If
            End If

            If Left(line_in, 6) = "Output" Then
                ' Text after the first 13 characters is taken as a path; Main uses only its
                ' folder.
                filecopy = Trim(Right(line_in, Len(line_in) - 13))

            End If
        Loop

        FileClose(n)   ' Close log file.

        If Len(ToxswaFileName) = 0 Then Return False Else Return True

    End Function

    ''' <summary>
    ''' Writes the output file in two parts. The first is a "*" header echoing the log until its
    ''' Method line, followed by the application table. The second is one line per .bin record with
    ''' a date and two columns. The log is walked through List1 by setting SelectedIndex and reading
    ''' Text, so the selection is the reading cursor.
    ''' </summary>
    Private Sub WriteTOXSWAFile(ByVal file_to_write As String, ByVal frm As Form1, ByVal binfile As String, ByVal YearsToSkip As Integer)

        Dim bin_year As Integer
        Dim datejul As String = ""
        Dim prev_dayofyear As Short
        Dim jul_date As Integer
        Dim file_out As Short
        Dim file_bin As Short
        Dim first_year As Integer
        Dim i As Long
        Dim j As Short
        Dim index As Short
        Dim drawday As Short
        Dim dayofyear As Short
        Dim len_in As Integer
        Dim list_idx As Short
        Dim metajaar As Boolean
        ' Cumulative days at the end of each month, for normal years (month) and leap years
        ' (month_1).
        Dim month As Object = New Object() {0, 31, 59, 90, 120, 151, 181, 212, 243, 273, 304, 334, 365}
        Dim month_1 As Object = New Object() {0, 31, 60, 91, 121, 152, 182, 213, 244, 274, 305, 335, 366}
        Dim month_str As Object = New Object() {"Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec"}
        Dim nr_vars As Short
        Dim nrec As Integer
        Dim pest_flux_drain As Single
        Dim simjaar As String = "" ' stand alone year for reference (i.e. first calculated year of simulation)
        Dim tijd As Object
        Dim singlevar() As Single
        Dim colonpos As Integer
        Dim m2Toutput As String
        Dim nr_of_run As Short
        Dim appl_dose As Short
        Dim appl_month As String
        Dim appl_day As Object
        Dim leap As Boolean

        file_out = FreeFile()     'write txt (*.inp for the year during simulation is required
        FileOpen(file_out, file_to_write, OpenMode.Output)

        datejul = Now
        PrintLine(file_out, "*", TAB(5), "MACRO to TOXSWA input file (" & file_to_write & ") created on " & datejul)
        For i = 1 To frm.List1.Items.Count
            frm.List1.SelectedIndex = i - 1
            If Left(frm.List1.Text, 8) = "Scenario" Then
                ' InStr returns the 1-based position, or 0 when absent, so any "D3" in the
                ' Scenario line selects the leap-year table.
                leap = InStr(frm.List1.Text, "D3")
                If leap = False Then
                    metajaar = False
                Else
                    metajaar = True
                End If
            End If
            If Left(frm.List1.Text, 10) = "Simulation" Then
                tijd = Left(frm.List1.Text, 32)
                ' Takes the last four characters of the first 32 and subtracts one, so "…1925"
                ' gives simjaar "1924"; later day-number rollovers move it forward.
                simjaar = Right(tijd, 4) - 1
            End If
            If Left(frm.List1.Text, 6) = "Method" Then
                Exit For
            Else
                PrintLine(file_out, "*", TAB(5), frm.List1.Text)
            End If
        Next

        ' After the loop, the Method line is selected, or the last line if none exists. Its text
        ' after the colon becomes the application type.
        colonpos = InStr(frm.List1.Text, ":")
        m2Toutput = Trim(Right(frm.List1.Text, Len(frm.List1.Text) - colonpos))
        PrintLine(file_out, "$", TAB(5), "Application type : " & m2Toutput)
        frm.List1.SelectedIndex = frm.List1.SelectedIndex + 1
        ' Only the last character is read, so the application count can be 1 to 9.
        nr_of_run = CShort(Right(Trim(frm.List1.Text), 1))
        PrintLine(file_out, "*", TAB(5), "Number of applications (-) ")
        PrintLine(file_out, "# ", TAB(5), nr_of_run)
        PrintLine(file_out, "*", TAB(5), "Application (-)", TAB(25), "Date (-)", TAB(40), "Mass (g ai/ha)")

        ' Skips one line; each loop pass advances first, so the application lines read start two
        ' lines after the count line.
        frm.List1.SelectedIndex = frm.List1.SelectedIndex + 1
        prev_dayofyear = 0
        appl_day = 0
        appl_month = 0
        For j = 1 To nr_of_run
            frm.List1.SelectedIndex = frm.List1.SelectedIndex + 1
            datejul = Trim(Right(frm.List1.Text, Len(frm.List1.Text) - 16))
            index = InStr(datejul, "g/ha")
            ' CShort rounds the dose to a whole number.
            appl_dose = CShort(Trim(Left(datejul, index - 1)))
            drawday = InStr(frm.List1.Text, "day")
            ' The day number is the text after "day": in "… day 135", drawday points at the "d",
            ' and Len - drawday - 2 characters remain, giving " 135".
            dayofyear = CShort(Right(frm.List1.Text, Len(frm.List1.Text) - drawday - 2))
            ' A day number smaller than the previous one means the applications moved into the
            ' next year.
            If dayofyear < prev_dayofyear Then
                simjaar = CDbl(simjaar) + 1
            End If
            prev_dayofyear = dayofyear
            ' Finds the first month whose cumulative total reaches the day. In a normal year, 135
            ' passes 120 but not 151, giving day 15 of "May"; the leap table gives 14-May. Days
            ' beyond the table's last total keep the previous day and month.
            For i = 1 To 12
                If metajaar = False Then
                    If dayofyear <= month(i) Then
                        appl_day = dayofyear - month(i - 1)
                        appl_month = month_str(i - 1)
                        Exit For
                    End If
                Else
                    If dayofyear <= month_1(i) Then
                        appl_day = dayofyear - month_1(i - 1)
                        appl_month = month_str(i - 1)
                        Exit For
                    End If
                End If
            Next
            PrintLine(file_out, "#", TAB(5), j, TAB(25), appl_day & "-" & appl_month & "-" & simjaar, TAB(40), appl_dose)
        Next
        frm.List1.SelectedIndex = 0
        PrintLine(file_out, "*")
        PrintLine(file_out, "*", TAB(2), "Time (YYYYMMDDHHMM)", TAB(25), "Drainage_mm/h", TAB(40), "Pest._flux_to_drains_mg/m2/h")
        ReDim singlevar(2)
        file_bin = FreeFile()     'read binary file
        FileOpen(file_bin, binfile, OpenMode.Binary)
        ' The first record holds the record count and then the record length in bytes.
        FileGet(file_bin, nrec, 1L) '1 record
        FileGet(file_bin, len_in)
        ' Each record is one Integer time stamp followed by Singles, so a length of 80 gives 19
        ' values in singlevar(1..19).
        nr_vars = CShort((len_in / 4) - 1) 'nr of integers (record lenght / 4) - 1 (time at end of time step)
        ReDim singlevar(nr_vars)
        ' Moves past the whole first record, so the loop starts at the first data record.
        Seek(file_bin, len_in + 1)
        For i = 1 To nrec
            ' -1L reads at the current position, so the time stamp and the nr_vars values are read
            ' in sequence.
            FileGet(file_bin, bin_year, -1L)
            datejul = ConvertJulianDate(bin_year, DateFormat:=1)
            If i = 1 Then
                first_year = CInt(Left(Trim(datejul), 4)) 'first year read from *.bin
            End If
            ' ConvertJulianDate puts a leading space before the year, so Trim is needed before
            ' taking four characters.
            jul_date = CInt(Left(Trim(datejul), 4)) 'next years
            For list_idx = 1 To nr_vars
                FileGet(file_bin, singlevar(list_idx))
            Next
            ' With first_year 1901 and YearsToSkip 6, records are written from 1907 on.
            If (jul_date - YearsToSkip - first_year) >= 0 Then
                ' Index 18 requires a record length of at least 76 bytes; a shorter one throws out
                ' of range.
                PrintLine(file_out, TAB(1), datejul, TAB(25), Format(singlevar(1), "0.000000E+00"), TAB(40), Format(singlevar(18), "0.000000E+00"))
            End If
            pest_flux_drain = singlevar(2)
        Next i
        FileClose(file_out)
        FileClose(file_bin)


    End Sub

    ''' <summary>
    ''' Turns a time stamp in minutes into a date string built from the year, two-digit month and
    ''' day, and two-digit hour and minute. DateFormat chooses the separators: 1 is the compact
    ''' YYYYMMDDHHMM used above, and 0, 2, 3 and 4 add spaces, colons, seconds or dashes. Any other
    ''' value returns "". The parts are also returned through the optional ByRef strings.
    ''' </summary>
    Private Function ConvertJulianDate(ByVal juldate As Integer, Optional ByRef theYear As String = "",
    Optional ByRef theMonth As String = "", Optional ByRef theDay As String = "",
    Optional ByRef theHour As String = "", Optional ByRef theMinute As String = "",
    Optional ByRef DateFormat As Short = 0) As String

        Dim jm1 As String, dm1 As String, wh_jm1 As String
        Dim i As Short, B As Integer, D As Integer, L As Integer, m As Integer
        Dim Y As Integer, N As Integer, s As String
        Dim DD As Integer, MM As Integer, YY As Integer
        Dim minute As Short


        'Needed to obtain the time in juliand date (days) including the time expressed in minutes
        minute = CShort(juldate Mod 1440)
        ' CShort rounds rather than truncates. For minute 90, i becomes 2 and minute becomes -30;
        ' the correction further down turns this into 1:30.
        i = CShort(minute / 60)
        minute = minute - i * 60
        ' Subtracting the hour and minute leaves a whole number of minutes for the day. Dividing
        ' by 1440 gives days, and the constants shift that count into the day number that the
        ' calendar arithmetic below expects.
        juldate = CInt(((juldate - minute - i * 60) / 60 / 24) + 2444238.5 - 722814)

        B = juldate

        If juldate >= 2299161 Then
            D = Int((juldate - 1867216 - 0.25) / 36524.25)
            B = juldate + 1 + D - Int(D * 0.25)
        End If


        L = (B + 1524)
        N = Int(6680 + ((L - 2439870 - 122.1) / 365.25))
        m = (365 * N + Int(0.25 * N))

        Y = Int((L - m) / 30.6001)
        DD = (L - m - Int(30.6001 * Y))
        MM = Y - 1

        If MM > 12 Then MM = MM - 12
        YY = (N - 4715)

        If MM > 2 Then YY = YY - 1
        If YY <= 0 Then YY = YY - 1

        jm1 = Str(MM)

        ' Str gives a leading space for positive values, so " 5" becomes "05" by overwriting that
        ' space. Two-digit values are only trimmed.
        If MM < 10 Then
            Mid(jm1, 1) = "0"
        Else
            jm1 = Trim(jm1)
        End If

        wh_jm1 = Str(DD)

        If wh_jm1 < 10 Then

            Mid(wh_jm1, 1) = "0"
        Else
            wh_jm1 = Trim(wh_jm1)
        End If

        ' Reverses the rounding-up of the hour: -30 becomes 30 minutes and the hour drops by one.
        If minute < 0 Then
            minute = minute * -1
            minute = 60 - minute
            i = i - 1
        End If

        s = Str(i)

        If s < 10 Then
            Mid(s, 1) = "0"
        Else
            s = Trim(s)
        End If

        dm1 = Str(minute)

        If dm1 < 10 Then

            Mid(dm1, 1) = "0"
        Else
            dm1 = Trim(dm1)
        End If

        If Not IsNothing(theYear) Then theYear = CStr(YY)
        If Not IsNothing(theMonth) Then theMonth = jm1
        If Not IsNothing(theDay) Then theDay = wh_jm1
        If Not IsNothing(theHour) Then theHour = s
        If Not IsNothing(theMinute) Then theMinute = dm1

        Select Case DateFormat
            Case 0
                ' Str(YY) keeps its leading space in every format, so callers trim the result.
                Return Str(YY) & jm1 & wh_jm1 & " " & s & ":" & dm1
            Case 1
                Return Str(YY) & jm1 & wh_jm1 & s & dm1
            Case 2
                Return Str(YY) & jm1 & wh_jm1 & " " & s & ":" & dm1 & ":" & "00"
            Case 3
                Return Str(YY) & jm1 & wh_jm1 & ":" & s & ":" & dm1
            Case 4
                Return Str(YY) & "-" & jm1 & "-" & wh_jm1 & " " & s & ":" & dm1
            Case Else
                Return ""
        End Select

    End Function



End Module
