' Merges a numbered run of GPS logger files into one output under LOGS: a joined log, a CSV table,
' or KML and KMZ tracks with absolute, ground-clamped or relative altitudes. Each output button
' runs the same chain of existence check, order check, output creation and merge, and stops once a
' step leaves the shared FileCheck flag at 0. Creation opens the shared writer sw and the merge
' fills and closes it, so they must run in that order. Each GGA sentence is parsed into decimal
' degrees, smoothed if asked, given distance, speed and acceleration over an assumed 0.1 s step,
' and replaced by output text.
Imports System.Globalization
Imports System.IO
Imports System.IO.Packaging
Imports System.Threading


''' <summary>
''' The form's fields carry all state between the button handlers, the merge loops and the parsers;
''' no routine takes arguments except distance, the degree converters and AddToArchive, so every
''' routine reads and writes these shared fields directly.
''' </summary>
Public Class GARVEVEL_APP
    ''' <summary>
    ''' Kept as a field for the life of the form so the named mutex stays owned by this process; a
    ''' second start finds it owned and quits in the Load handler.
    ''' </summary>
    Dim objMutex As Mutex
    ''' <summary>
    ''' Two separate dialogs, so the first-file and last-file pickers each keep their own selection
    ''' between clicks.
    ''' </summary>
    Dim OpenFileDialog1 As New OpenFileDialog
    Dim OpenFileDialog2 As New OpenFileDialog

    ''' <summary>
    ''' Set by the pickers, then overwritten from the text boxes by every output handler; the folder
    ''' fields are set only by the pickers.
    ''' </summary>
    Dim StartFileName As String
    Dim StartFilePath As String
    Dim EndFileName As String
    Dim EndFilePath As String
    ''' <summary>
    ''' Built as folder, backslash and name; used only by Check_File_Exist.
    ''' </summary>
    Dim StartFileFullPath As String
    Dim EndFileFullPath As String
    ''' <summary>
    ''' Name of the numbered file being read, rebuilt for each number and reused in the progress and
    ''' error messages.
    ''' </summary>
    Dim TempFileName As String
    ''' <summary>
    ''' Step result shared by the whole chain: each step sets 1 on success and 0 on failure, and the
    ''' handlers test it after every call.
    ''' </summary>
    Dim FileCheck As Byte
    Dim temp_string As String
    ''' <summary>
    ''' Series numbers taken from the two names by Check_File_Order; every merge loop runs from the
    ''' first to the last, both included.
    ''' </summary>
    Dim StartFileNumber As Integer
    Dim EndFileNumber As Integer
    Dim FileName As String
    ''' <summary>
    ''' Output writer opened by a CreateOutPutFile_ routine and written and closed by the matching
    ''' merge routine.
    ''' </summary>
    Dim sw As StreamWriter
    ''' <summary>
    ''' Loop counters kept as fields: i walks file numbers and output-name indexes, j the lines of
    ''' one file, k the stored placemarks.
    ''' </summary>
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer
    ''' <summary>
    ''' Number of lines in the current input file; it bounds the ReadLine loop.
    ''' </summary>
    Dim linecount As Integer
    ''' <summary>
    ''' The current input line. The parsers overwrite it with the formatted output text, and the
    ''' merge loop then writes whatever it holds.
    ''' </summary>
    Dim line As String
    ''' <summary>
    ''' Output file names without the folder, shown in the status box when a run ends.
    ''' </summary>
    Dim mergedlog As String
    Dim mergedtxt As String
    ''' <summary>
    ''' In KMZ runs this holds the intermediate KML name, which is deleted once the KMZ is packed;
    ''' mergedkmz then holds the package name.
    ''' </summary>
    Dim mergedkml As String
    Dim mergedkmz As String
    ''' <summary>
    ''' Split returns a new array that replaces this one, so the declared size sets no limit on the
    ''' number of fields.
    ''' </summary>
    Dim parse_GPS(25) As String
    ''' <summary>
    ''' Comma separator for the NMEA fields.
    ''' </summary>
    Dim GPS_parse_separator() As String = {","}
    ''' <summary>
    ''' Substrings holding the degree part and the minute part of the NMEA position fields.
    ''' </summary>
    Dim lat_degrees_string As String
    Dim lat_minutes_string As String
    Dim lon_degrees_string As String
    Dim lon_minutes_string As String
    Dim lat As String
    ''' <summary>
    ''' Numeric degrees and minutes of the latitude; lon1 and lon2 hold the same for the longitude.
    ''' </summary>
    Dim lat1 As Double
    Dim lat2 As Double
    Dim lon As String
    Dim lon1 As Double
    Dim lon2 As Double
    Dim alt As Double
    ''' <summary>
    ''' Values of the current sentence after parsing and any averaging; the output lines print
    ''' these.
    ''' </summary>
    Dim altitude As Double
    Dim longitude As Double
    Dim latitude As Double
    ''' <summary>
    ''' Geoid separation from GGA field 11 in the parsers that read it.
    ''' </summary>
    Dim GeoID As Double
    ''' <summary>
    ''' Altitude minus GeoID; it fills the orthometric-height column of the TXT table and the Height
    ''' value of the 2D KMZ points.
    ''' </summary>
    Dim rel_altitude As Double
    ''' <summary>
    ''' Set by the KML and KMZ parsers: 1 when line now holds a coordinate triple to write,
    ''' otherwise 0.
    ''' </summary>
    Dim kml_check As Byte
    ''' <summary>
    ''' Count of non-blank lines already handled in a TXT or KMZ run; 0 marks the first line, whose
    ''' position only seeds current_.
    ''' </summary>
    Dim measurment_number As Integer
    ''' <summary>
    ''' Position pair for the distance step: current_ holds the newest position and previous_ the
    ''' one before. Unlike the averaging buffers, the merge routines do not zero them.
    ''' </summary>
    Dim previous_Lon As Double
    Dim current_Lon As Double
    Dim current_Alt As Double
    Dim previous_Alt As Double
    Dim previous_Lat As Double
    Dim current_Lat As Double
    ''' <summary>
    ''' Metres between the last two positions, horizontal for D2 and with the height change for D3;
    ''' the speeds divide these by 0.1 s.
    ''' </summary>
    Dim D2_distance As Double
    Dim D2_speed As Double
    Dim D3_distance As Double
    Dim D3_speed As Double
    ''' <summary>
    ''' Two-slot history for the optional two-point average of distance and speed; slot 0 is the
    ''' newest value.
    ''' </summary>
    Dim previous0_D2_distance As Double
    Dim previous0_D2_speed As Double
    Dim previous0_D3_distance As Double
    Dim previous0_D3_speed As Double
    Dim previous1_D2_distance As Double
    Dim previous1_D2_speed As Double
    Dim previous1_D3_distance As Double
    Dim previous1_D3_speed As Double
    ''' <summary>
    ''' Three-slot history of raw positions for the moving average: slot 0 newest, slot 2 oldest.
    ''' </summary>
    Dim previous0_Alt As Double
    Dim previous0_Lat As Double
    Dim previous0_Lon As Double
    Dim previous0_Geo As Double
    Dim previous1_Alt As Double
    Dim previous1_Lat As Double
    Dim previous1_Lon As Double
    Dim previous1_Geo As Double
    Dim previous2_Alt As Double
    Dim previous2_Lat As Double
    Dim previous2_Lon As Double
    Dim previous2_Geo As Double

    ''' <summary>
    ''' Number of non-zero positions the moving average has stored since its last restart; 0 and 1
    ''' select the one- and two-point cases, 2 or more the three-point case.
    ''' </summary>
    Dim buffer_counter As Integer
    ''' <summary>
    ''' Last three raw latitudes and longitudes, zeros included; used only to detect three empty
    ''' positions in a row, which restarts the average.
    ''' </summary>
    Dim lat_buffer_counter0 As Double
    Dim lat_buffer_counter1 As Double
    Dim lat_buffer_counter2 As Double
    Dim lon_buffer_counter0 As Double
    Dim lon_buffer_counter1 As Double
    Dim lon_buffer_counter2 As Double
    ''' <summary>
    ''' Time from GGA field 1. ParseExact fills in the current date, and only the time part is ever
    ''' printed.
    ''' </summary>
    Dim temp_date As Date = Nothing
    ''' <summary>
    ''' First the KMZ file name found free, then its full path.
    ''' </summary>
    Dim KMZFilePath As String
    ''' <summary>
    ''' One Placemark string per written position, collected during a KMZ merge and written after
    ''' the track. Slot 0 stays empty, so the list starts with a blank line.
    ''' </summary>
    Dim points_string(0) As String
    ''' <summary>
    ''' Reference height from the text box; subtracted in the TXT Altitude(Relative) column and from
    ''' every altitude in the _R outputs.
    ''' </summary>
    Dim basic_altitude As Double
    ''' <summary>
    ''' Speeds of the last two positions, used to derive acceleration; each parsing merge zeroes
    ''' them first.
    ''' </summary>
    Dim previous_2D_acc_speed As Double
    Dim current_2D_acc_speed As Double
    Dim previous_3D_acc_speed As Double
    Dim current_3D_acc_speed As Double
    ''' <summary>
    ''' Change of speed over the assumed 0.1 s step, in metres per second squared.
    ''' </summary>
    Dim acc_2D As Double
    Dim acc_3D As Double
    ''' <summary>
    ''' Allows one running instance, then sets the thread culture so Double.Parse and the default
    ''' number formats use a dot as the decimal separator, as NMEA fields do.
    ''' </summary>
    Private Sub GARVEVEL_APP_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Created without initial ownership; the zero-timeout WaitOne then tries to take it
        ' without blocking.
        objMutex = New Mutex(False, "MyApplicationName")
        ' False means another process already owns the mutex.
        If objMutex.WaitOne(0, False) = False Then
            ' Releases this handle before leaving so nothing stays open.
            objMutex.Close()
            objMutex = Nothing
            ' The message box blocks until dismissed; End then stops the process at once, without
            ' the form's closing events.
            MessageBox.Show("Another instance is already running!")
            End
        End If

        ' set the decimal separator to the dot notation
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
    End Sub
    ''' <summary>
    ''' Picks the first log. Only the name goes to the text box; the folder goes to StartFilePath,
    ''' which the merge later uses for every numbered file.
    ''' </summary>
    Private Sub Button_FirstFile_Click(sender As Object, e As EventArgs) Handles Button_FirstFile.Click
        ' With both checks on, the dialog only returns an existing file.
        OpenFileDialog1.CheckFileExists = True
        OpenFileDialog1.CheckPathExists = True
        OpenFileDialog1.Title = "Please Select a File"
        ' Starts in LOGS\RAW under the working directory, the same base the outputs are written
        ' to.
        OpenFileDialog1.InitialDirectory = Directory.GetCurrentDirectory() & "\LOGS\RAW"
        OpenFileDialog1.Filter = "LOG Files (*.log*)|*.log"

        ' Cancel leaves the earlier choice and the text box unchanged.
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            TextBox_FirstFile.Text = Path.GetFileName(OpenFileDialog1.FileName)
            ' Same name as shown in the text box; the output handlers read it back from there.
            StartFileName = Path.GetFileName(OpenFileDialog1.FileName)
            StartFilePath = Path.GetDirectoryName(OpenFileDialog1.FileName)
        End If
    End Sub
    ''' <summary>
    ''' Picks the last log. EndFilePath is used only to check that this file exists; the files
    ''' themselves are read from the start folder.
    ''' </summary>
    Private Sub Button_LastFile_Click(sender As Object, e As EventArgs) Handles Button_LastFile.Click
        OpenFileDialog2.CheckFileExists = True
        OpenFileDialog2.CheckPathExists = True
        OpenFileDialog2.Title = "Please Select a File"
        OpenFileDialog2.InitialDirectory = Directory.GetCurrentDirectory() & "\LOGS\RAW"
        OpenFileDialog2.Filter = "LOG Files (*.log*)|*.log"

        If OpenFileDialog2.ShowDialog() = Windows.Forms.DialogResult.OK Then
            TextBox_LastFile.Text = Path.GetFileName(OpenFileDialog2.FileName)
            ' Parsed by Check_File_Order for the upper bound of the range.
            EndFileName = Path.GetFileName(OpenFileDialog2.FileName)
            EndFilePath = Path.GetDirectoryName(OpenFileDialog2.FileName)
        End If
    End Sub
    ''' <summary>
    ''' Plain joined log. The four steps run in order, and each one's FileCheck result decides
    ''' whether the next runs.
    ''' </summary>
    Private Sub Button_LOG_Click(sender As Object, e As EventArgs) Handles Button_LOG.Click
        ' The name is read from the text box, so a typed name overrides the picked one while the
        ' folder stays as picked. With no pick, the folder is Nothing and the path becomes a
        ' backslash plus the name.
        StartFileName = TextBox_FirstFile.Text
        StartFileFullPath = StartFilePath & "\" & StartFileName
        EndFileName = TextBox_LastFile.Text
        EndFileFullPath = EndFilePath & "\" & EndFileName
        ' Both files must exist before the numbers are compared.
        Check_File_Exist()
        If FileCheck = 0 Then Exit Sub
        ' Sets StartFileNumber and EndFileNumber, which bound the merge loop.
        Check_File_Order()
        If FileCheck = 0 Then Exit Sub
        ' Opens sw on a new MERGED_n.LOG and sets mergedlog.
        CreateOutPutFile_LOG()
        If FileCheck = 0 Then Exit Sub
        ' Closes sw itself on every path it takes.
        MergeToLogFile()
        If FileCheck = 0 Then Exit Sub
        ' mergedlog was set by the creator, so the message names the file just written.
        TextBox_Data.AppendText(mergedlog & " ... OK")
        TextBox_Data.AppendText(vbNewLine)
        ' Opens the LOGS folder so the new file can be seen.
        System.Diagnostics.Process.Start("explorer.exe", Directory.GetCurrentDirectory() & "\LOGS")

    End Sub
    ''' <summary>
    ''' CSV table: same chain with the TXT creator and merger.
    ''' </summary>
    Private Sub Button_TXT_Click(sender As Object, e As EventArgs) Handles Button_TXT.Click
        StartFileName = TextBox_FirstFile.Text
        StartFileFullPath = StartFilePath & "\" & StartFileName
        EndFileName = TextBox_LastFile.Text
        EndFileFullPath = EndFilePath & "\" & EndFileName
        Check_File_Exist()
        If FileCheck = 0 Then Exit Sub
        Check_File_Order()
        If FileCheck = 0 Then Exit Sub
        ' Writes the header row before any data row.
        CreateOutPutFile_TXT()
        If FileCheck = 0 Then Exit Sub
        MergeToTxtFile()
        If FileCheck = 0 Then Exit Sub
        TextBox_Data.AppendText(mergedtxt & " ... OK")
        TextBox_Data.AppendText(vbNewLine)
        System.Diagnostics.Process.Start("explorer.exe", Directory.GetCurrentDirectory() & "\LOGS")


    End Sub
    ''' <summary>
    ''' 3D track with absolute altitudes.
    ''' </summary>
    Private Sub Button_KML_Click(sender As Object, e As EventArgs) Handles Button_KML.Click
        StartFileName = TextBox_FirstFile.Text
        StartFileFullPath = StartFilePath & "\" & StartFileName
        EndFileName = TextBox_LastFile.Text
        EndFileFullPath = EndFilePath & "\" & EndFileName
        Check_File_Exist()
        If FileCheck = 0 Then Exit Sub
        Check_File_Order()
        If FileCheck = 0 Then Exit Sub
        ' Opens the KML and writes its header, leaving the coordinates element open.
        CreateOutPutFile_KML()
        If FileCheck = 0 Then Exit Sub
        MergeToKmlFile()
        If FileCheck = 0 Then Exit Sub
        TextBox_Data.AppendText(mergedkml & " ... OK")
        TextBox_Data.AppendText(vbNewLine)
        System.Diagnostics.Process.Start("explorer.exe", Directory.GetCurrentDirectory() & "\LOGS")

    End Sub
    ''' <summary>
    ''' 2D track clamped to the ground.
    ''' </summary>
    Private Sub Button_KML_G_Click(sender As Object, e As EventArgs) Handles Button_KML_G.Click
        StartFileName = TextBox_FirstFile.Text
        StartFileFullPath = StartFilePath & "\" & StartFileName
        EndFileName = TextBox_LastFile.Text
        EndFileFullPath = EndFilePath & "\" & EndFileName
        Check_File_Exist()
        If FileCheck = 0 Then Exit Sub
        Check_File_Order()
        If FileCheck = 0 Then Exit Sub
        CreateOutPutFile_KML_2D()
        If FileCheck = 0 Then Exit Sub
        MergeToKmlFile_2D()
        If FileCheck = 0 Then Exit Sub
        TextBox_Data.AppendText(mergedkml & " ... OK")
        TextBox_Data.AppendText(vbNewLine)
        System.Diagnostics.Process.Start("explorer.exe", Directory.GetCurrentDirectory() & "\LOGS")

    End Sub

    ''' <summary>
    ''' 3D track plus a point Placemark per position, packed into a KMZ.
    ''' </summary>
    Private Sub Button_KMZ_Click(sender As Object, e As EventArgs) Handles Button_KMZ.Click
        StartFileName = TextBox_FirstFile.Text
        StartFileFullPath = StartFilePath & "\" & StartFileName
        EndFileName = TextBox_LastFile.Text
        EndFileFullPath = EndFilePath & "\" & EndFileName
        Check_File_Exist()
        If FileCheck = 0 Then Exit Sub
        Check_File_Order()
        If FileCheck = 0 Then Exit Sub
        ' Creates the intermediate KML that MergeToKmzFile later packs and deletes.
        CreateOutPutFile_KMZ()
        If FileCheck = 0 Then Exit Sub
        MergeToKmzFile()
        If FileCheck = 0 Then Exit Sub
        ' mergedkmz is set by MergeToKmzFile after packing, so it names the package, not the
        ' intermediate KML.
        TextBox_Data.AppendText(mergedkmz & " ... OK")
        TextBox_Data.AppendText(vbNewLine)
        System.Diagnostics.Process.Start("explorer.exe", Directory.GetCurrentDirectory() & "\LOGS")

    End Sub
    ''' <summary>
    ''' 2D variant of the KMZ output.
    ''' </summary>
    Private Sub Button_KMZ_G_Click(sender As Object, e As EventArgs) Handles Button_KMZ_G.Click
        StartFileName = TextBox_FirstFile.Text
        StartFileFullPath = StartFilePath & "\" & StartFileName
        EndFileName = TextBox_LastFile.Text
        EndFileFullPath = EndFilePath & "\" & EndFileName
        Check_File_Exist()
        If FileCheck = 0 Then Exit Sub
        Check_File_Order()
        If FileCheck = 0 Then Exit Sub
        CreateOutPutFile_KMZ_2D()
        If FileCheck = 0 Then Exit Sub
        MergeToKmzFile_2D()
        If FileCheck = 0 Then Exit Sub
        TextBox_Data.AppendText(mergedkmz & " ... OK")
        TextBox_Data.AppendText(vbNewLine)
        System.Diagnostics.Process.Start("explorer.exe", Directory.GetCurrentDirectory() & "\LOGS")

    End Sub
    ''' <summary>
    ''' Track whose altitudes are offset by the basic altitude and drawn relative to the ground.
    ''' </summary>
    Private Sub Button_KML_R_Click(sender As Object, e As EventArgs) Handles Button_KML_R.Click
        StartFileName = TextBox_FirstFile.Text
        StartFileFullPath = StartFilePath & "\" & StartFileName
        EndFileName = TextBox_LastFile.Text
        EndFileFullPath = EndFilePath & "\" & EndFileName
        Check_File_Exist()
        If FileCheck = 0 Then Exit Sub
        Check_File_Order()
        If FileCheck = 0 Then Exit Sub
        CreateOutPutFile_KML_R()
        If FileCheck = 0 Then Exit Sub
        MergeToKmlFile_R()
        If FileCheck = 0 Then Exit Sub
        TextBox_Data.AppendText(mergedkml & " ... OK")
        TextBox_Data.AppendText(vbNewLine)
        System.Diagnostics.Process.Start("explorer.exe", Directory.GetCurrentDirectory() & "\LOGS")

    End Sub
    ''' <summary>
    ''' KMZ variant of the relative-altitude track.
    ''' </summary>
    Private Sub Button_KMZ_R_Click(sender As Object, e As EventArgs) Handles Button_KMZ_R.Click
        StartFileName = TextBox_FirstFile.Text
        StartFileFullPath = StartFilePath & "\" & StartFileName
        EndFileName = TextBox_LastFile.Text
        EndFileFullPath = EndFilePath & "\" & EndFileName
        Check_File_Exist()
        If FileCheck = 0 Then Exit Sub
        Check_File_Order()
        If FileCheck = 0 Then Exit Sub
        CreateOutPutFile_KMZ_R()
        If FileCheck = 0 Then Exit Sub
        MergeToKmzFile_R()
        If FileCheck = 0 Then Exit Sub
        TextBox_Data.AppendText(mergedkmz & " ... OK")
        TextBox_Data.AppendText(vbNewLine)
        System.Diagnostics.Process.Start("explorer.exe", Directory.GetCurrentDirectory() & "\LOGS")

    End Sub


    ''' <summary>
    ''' Checks the start file and then the end file; a missing start file stops before the end file
    ''' is checked.
    ''' </summary>
    Public Sub Check_File_Exist()
        ' File.Exists returns False for Nothing, an empty or malformed path, as well as for an
        ' absent file, so every such case ends up in the error branch.
        If File.Exists(StartFileFullPath) = True Then
            TextBox_Data.AppendText("Start File Exists ... OK")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 1
        Else
            TextBox_Data.AppendText("Start File Exists ... ERROR")
            TextBox_Data.AppendText(vbNewLine)
            TextBox_Data.AppendText("Stop")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 0
            Exit Sub
        End If

        If File.Exists(EndFileFullPath) = True Then
            TextBox_Data.AppendText("End File Exists ... OK")
            TextBox_Data.AppendText(vbNewLine)
            ' Both checks passed, so the chain may go on.
            FileCheck = 1
        Else
            TextBox_Data.AppendText("End File Exists ... ERROR")
            TextBox_Data.AppendText(vbNewLine)
            TextBox_Data.AppendText("Stop")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 0
            Exit Sub
        End If

    End Sub 'Check if both start and end file exists
    ''' <summary>
    ''' Takes the series number from each name by removing "GDL_" and ".LOG" with a case-sensitive
    ''' Replace, so "GDL_0012.LOG" gives 12. Any other leftover text, including a lower-case
    ''' extension, is not a number, and is reported as a file order error.
    ''' </summary>
    Public Sub Check_File_Order()
        temp_string = StartFileName.Replace("GDL_", "")
        temp_string = temp_string.Replace(".LOG", "")
        Dim start_parsed As Boolean = Integer.TryParse(temp_string, StartFileNumber)
        temp_string = EndFileName.Replace("GDL_", "")
        temp_string = temp_string.Replace(".LOG", "")
        Dim end_parsed As Boolean = Integer.TryParse(temp_string, EndFileNumber)
        ' And does not short-circuit, so all three parts are evaluated; a failed TryParse leaves
        ' its number at 0 and the False flag still reaches the error branch. Equal numbers pass,
        ' merging a single file. Example: GDL_0003.LOG to GDL_0001.LOG gives 3 <= 1, False, so the
        ' run stops.
        If start_parsed And end_parsed And StartFileNumber <= EndFileNumber Then
            TextBox_Data.AppendText("File Order ... OK")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 1
        Else
            TextBox_Data.AppendText("File Order ... ERROR")
            TextBox_Data.AppendText(vbNewLine)
            TextBox_Data.AppendText("Stop")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 0
            Exit Sub
        End If
    End Sub 'Check if start file number is smaller or equal to the end file number 
    ''' <summary>
    ''' Finds the first free MERGED_n.LOG in LOGS and opens sw on it; any exception here, such as a
    ''' missing LOGS folder, becomes an error line and FileCheck 0.
    ''' </summary>
    Public Sub CreateOutPutFile_LOG()
        Try
            For i = 0 To 9999
                ' The index is not zero-padded, so MERGED_9.LOG is followed by MERGED_10.LOG.
                mergedlog = "MERGED_" + i.ToString() + ".LOG"
                ' An existing name keeps the loop going and the first absent one ends it, so a gap
                ' left by a deleted file is reused first. If all 10000 names exist, the loop ends
                ' on MERGED_9999.LOG.
                If (File.Exists(Directory.GetCurrentDirectory() & "\LOGS\" & mergedlog)) Then
                Else
                    Exit For
                End If
            Next
            FileName = Directory.GetCurrentDirectory() & "\LOGS\" & mergedlog
            ' CreateText opens a UTF-8 writer, creating the file or truncating an existing one.
            sw = File.CreateText(FileName)
            TextBox_Data.AppendText("Create Output File ... OK")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 1
        Catch e As Exception
            TextBox_Data.AppendText("Create Output File ... ERROR")
            TextBox_Data.AppendText(vbNewLine)
            TextBox_Data.AppendText("Stop")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 0
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Copies every non-blank line of the numbered files, trimmed, from the start number to the end
    ''' number into the open writer.
    ''' </summary>
    Public Sub MergeToLogFile()
        For i = StartFileNumber To EndFileNumber
            ' Declared outside the Try so that the catch can close the file, and the output, when a
            ' step fails; the output then keeps what was written before the failure.
            Dim sr As StreamReader = Nothing
            Try
                ' D4 pads to at least four digits: 12 becomes GDL_0012.LOG. Only this pattern is
                ' read, whatever names were picked.
                TempFileName = "GDL_" + i.ToString("D4") + ".LOG"
                ' Every numbered file is opened from the start file's folder. A number with no
                ' file throws here and goes to the Catch.
                sr = New StreamReader(StartFilePath & "\" & TempFileName)
                ' Reads the whole file a second time only to count its lines; ReadAllLines and
                ' ReadLine split lines the same way, so the count matches the number of ReadLine
                ' calls below.
                linecount = System.IO.File.ReadAllLines(StartFilePath & "\" & TempFileName).Length 'Check how many line has the file
                ' An empty file closes the output and ends the merge: later numbers are not read,
                ' and FileCheck keeps its last value, so the handler can still report OK.
                If (linecount = 0) Then
                    sw.Close()
                    Exit Sub
                End If
                For j = 0 To linecount - 1
                    ' Trim removes the spaces and tabs around the text, including a stray carriage
                    ' return.
                    line = sr.ReadLine().Trim()
                    If (line.Trim() <> "") And (line.Trim() <> vbNewLine) Then
                        sw.WriteLine(line.Trim())

                    End If
                Next
                ' Set after each file that was copied in full.
                FileCheck = 1 'Case at least one file exists
                sr.Close()
                TextBox_Data.AppendText("Append " + TempFileName + " ... OK")
                TextBox_Data.AppendText(vbNewLine)
            Catch e As Exception
                ' sr is Nothing when the file could not be opened, as for a number in the range
                ' with no file.
                If sr IsNot Nothing Then sr.Close()
                ' The output keeps every line written before the failing file.
                sw.Close()
                TextBox_Data.AppendText("Append " + TempFileName + " ... ERROR")
                TextBox_Data.AppendText(vbNewLine)
                TextBox_Data.AppendText("Stop")
                TextBox_Data.AppendText(vbNewLine)
                FileCheck = 0
                Exit Sub
            End Try
        Next
        sw.Close()
    End Sub 'Merge all the files from start to finish
    ''' <summary>
    ''' Like the LOG creator, but names MERGED_n.TXT and writes the header row first.
    ''' </summary>
    Public Sub CreateOutPutFile_TXT()
        Try
            For i = 0 To 9999
                mergedtxt = "MERGED_" + i.ToString() + ".TXT"
                If (File.Exists(Directory.GetCurrentDirectory() & "\LOGS\" & mergedtxt)) Then
                Else
                    Exit For
                End If
            Next
            FileName = Directory.GetCurrentDirectory() & "\LOGS\" & mergedtxt
            sw = File.CreateText(FileName)
            ' Thirteen columns in the order ParseGPSTxt builds each row; a change to one must be
            ' matched in the other.
            temp_string = "Time(UTC),Longitude,Latitude,Altitude(WGS84 ellipsoid),GeoID(Mean sea level),Height(Orthometric height),Altitude(Relative),Distance(2D),Speed(2D),Acceleration(2D),Distance(3D),Speed(3D),Acceleration(3D)"
            sw.WriteLine(temp_string)
            TextBox_Data.AppendText("Create Output File ... OK")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 1
        Catch e As Exception
            TextBox_Data.AppendText("Create Output File ... ERROR")
            TextBox_Data.AppendText(vbNewLine)
            TextBox_Data.AppendText("Stop")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 0
            Exit Sub
        End Try
    End Sub 'Creates an output txt file in a subfolder of the logger's main folder LOGS. 
    'Clears buffers and sets their values to zero
    Public Sub MergeToTxtFile()
        ' Zero marks the first non-blank line of the run; ParseGPSTxt uses it to seed the position
        ' pair.
        measurment_number = 0

        ' Restarts the moving average so no position from an earlier run is averaged in.
        buffer_counter = 0
        previous2_Lon = 0
        previous2_Lat = 0
        previous2_Alt = 0
        previous2_Geo = 0

        previous1_Lon = 0
        previous1_Lat = 0
        previous1_Alt = 0
        previous1_Geo = 0

        previous0_Lon = 0
        previous0_Lat = 0
        previous0_Alt = 0
        previous0_Geo = 0

        ' Zeroing the raw history is also the state that the three-zeros restart test compares
        ' against.
        lat_buffer_counter0 = 0
        lat_buffer_counter1 = 0
        lat_buffer_counter2 = 0

        lon_buffer_counter0 = 0
        lon_buffer_counter1 = 0
        lon_buffer_counter2 = 0

        ' Clears the history of the two-point distance and speed average.
        previous0_D2_distance = 0
        previous0_D2_speed = 0

        previous0_D3_distance = 0
        previous0_D3_speed = 0

        previous1_D2_distance = 0
        previous1_D2_speed = 0

        previous1_D3_distance = 0
        previous1_D3_speed = 0

        ' Clears the speeds the acceleration step compares.
        previous_2D_acc_speed = 0
        current_2D_acc_speed = 0

        previous_3D_acc_speed = 0
        current_3D_acc_speed = 0


        ' Same file walk as MergeToLogFile, but each non-blank line passes through ParseGPSTxt
        ' first.
        For i = StartFileNumber To EndFileNumber
            Dim sr As StreamReader = Nothing
            Try
                TempFileName = "GDL_" + i.ToString("D4") + ".LOG"
                sr = New StreamReader(StartFilePath & "\" & TempFileName)
                linecount = System.IO.File.ReadAllLines(StartFilePath & "\" & TempFileName).Length 'Check how many line has the file
                ' As in the LOG merge, an empty file closes the output and ends the run at that
                ' point.
                If (linecount = 0) Then
                    sw.Close()
                    Exit Sub
                End If
                For j = 0 To linecount - 1
                    line = sr.ReadLine().Trim()
                    If (line.Trim() <> "") And (line.Trim() <> vbNewLine) Then
                        ' ParseGPSTxt replaces line with a CSV row only for GGA sentences. Any
                        ' other non-blank line is written into the table unchanged.
                        ParseGPSTxt()
                        sw.WriteLine(line)
                        ' Counted for every non-blank line, GGA or not, so only the very first
                        ' line of the run can take the seed branch in ParseGPSTxt.
                        measurment_number = measurment_number + 1
                    End If
                Next
                ' Set after each completed file; the handler's test after the merge reads this
                ' value.
                FileCheck = 1
                sr.Close()
                TextBox_Data.AppendText("Append " + TempFileName + " ... OK")
                TextBox_Data.AppendText(vbNewLine)
            Catch e As Exception
                If sr IsNot Nothing Then sr.Close()
                sw.Close()
                TextBox_Data.AppendText("Append " + TempFileName + " ... ERROR")
                TextBox_Data.AppendText(vbNewLine)
                TextBox_Data.AppendText("Stop")
                TextBox_Data.AppendText(vbNewLine)
                FileCheck = 0
                Exit Sub
            End Try
        Next
        ' Reached only after the last number in the range.
        sw.Close()
    End Sub 'Calls a sub to parse NMMEA data and other calculations, cecks if line is empty or \r\n (windows newline char), and if not writes the line as created by ParseGPSTxt
    ''' <summary>
    ''' Reads only GGA sentences ("$" and a two-letter talker before "GGA", such as "$GPGGA"); the
    ''' other sentence types have another field layout and are left as they are. GGA fields: 1 time,
    ''' 2/3 latitude, 4/5 longitude, 9 altitude, 11 geoid separation. A sentence with fewer than
    ''' twelve fields throws on index 11 and the merge stops. On success, line is replaced by one
    ''' row of the TXT table.
    ''' </summary>
    Public Sub ParseGPSTxt()

        ' Trimmed again so that the first character is the dollar sign when the sentence starts
        ' with one.
        line = line.Trim()
        If (Microsoft.VisualBasic.Left(line, 1) = "$") And (Mid(line, 4, 3) = "GGA") Then
            ' StringSplitOptions.None keeps empty fields, so positions stay fixed when a value is
            ' blank: an empty latitude still leaves the longitude at index 4.
            parse_GPS = line.Split(GPS_parse_separator, StringSplitOptions.None)

            '************ Parse Latitude and Longitude *************
            If parse_GPS(2) <> "" Then
                ' Two degree digits, then minutes. Example: 5130.500 gives 51 and 30.500, so 51 +
                ' 30.5/60 = 51.508333.
                lat_degrees_string = Mid(parse_GPS(2), 1, 2)
                lat_minutes_string = Mid(parse_GPS(2), 3, 9)
                lat1 = Double.Parse(lat_degrees_string)
                lat2 = Double.Parse(lat_minutes_string)
                latitude = lat1 + (lat2 / 60)
                ' Any hemisphere other than N, an empty one included, gives a negative latitude.
                If parse_GPS(3) = "N" Then
                    latitude = latitude
                Else
                    latitude = -latitude
                End If
            Else
                ' A blank latitude becomes 0, which the later steps treat as no position.
                latitude = 0
            End If

            If parse_GPS(4) <> "" Then
                ' Longitude has three degree digits. Example: 00007.200 gives 0 and 07.200, so
                ' 7.2/60 = 0.12, and with W the result is -0.12.
                lon_degrees_string = Mid(parse_GPS(4), 1, 3)
                lon_minutes_string = Mid(parse_GPS(4), 4, 10)
                lon1 = Double.Parse(lon_degrees_string)
                lon2 = Double.Parse(lon_minutes_string)
                longitude = lon1 + (lon2 / 60)
                ' As for latitude, anything but E gives the western, negative sign.
                If parse_GPS(5) = "E" Then
                    longitude = longitude
                Else
                    longitude = -longitude
                End If
            Else
                longitude = 0
            End If
            '{Altitude}
            If parse_GPS(9) <> "" Then
                ' Parsed with the culture set in Load; an unparsable value throws, and the merge
                ' stops at that file with an append error.
                altitude = Double.Parse(parse_GPS(9))
            Else
                altitude = 0
            End If
            '{GeoID}
            If parse_GPS(11) <> "" Then
                ' Geoid separation; blank gives 0, so rel_altitude then equals the altitude.
                GeoID = Double.Parse(parse_GPS(11))
            Else
                GeoID = 0
            End If
            '************ Parse Latitude and Longitude END *************


            '************ Average the Latitude and Longitude *************
            If CheckBox_MA.Checked = True Then
                ' moving average of 3 to reduce noise
                lon_buffer_counter2 = lon_buffer_counter1
                ' The raw values are shifted in before any averaging, zeros included.
                lon_buffer_counter1 = lon_buffer_counter0
                lon_buffer_counter0 = longitude
                lat_buffer_counter2 = lat_buffer_counter1
                lat_buffer_counter1 = lat_buffer_counter0
                lat_buffer_counter0 = latitude
                ' All six raw values zero means the last three GGA sentences carried no position;
                ' the average then restarts from the next non-zero position.
                If lon_buffer_counter2 = 0 And lon_buffer_counter1 = 0 And lon_buffer_counter0 = 0 And lat_buffer_counter2 = 0 And lat_buffer_counter1 = 0 And lat_buffer_counter0 = 0 Then buffer_counter = 0
                ' First position after a restart is stored and passes through unchanged.
                If buffer_counter = 0 Then
                    ' A position with a zero coordinate is not stored and passes through
                    ' unaveraged, in every branch.
                    If longitude <> 0 And latitude <> 0 Then
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        buffer_counter = buffer_counter + 1
                    End If
                ElseIf buffer_counter = 1 Then
                    If longitude <> 0 And latitude <> 0 Then
                        previous1_Lon = previous0_Lon
                        previous1_Lat = previous0_Lat
                        previous1_Alt = previous0_Alt
                        previous1_Geo = previous0_Geo
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        ' The stored slots keep the raw values; only the output fields receive the
                        ' mean.
                        longitude = (previous0_Lon + previous1_Lon) / 2
                        latitude = (previous0_Lat + previous1_Lat) / 2
                        altitude = (previous0_Alt + previous1_Alt) / 2
                        GeoID = (previous0_Geo + previous1_Geo) / 2
                        buffer_counter = buffer_counter + 1
                    End If

                Else
                    ' Third position on: mean of the last three raw values. Example: 10, 11, 12
                    ' give 11, and a fourth value 13 gives 12, never an average of averages.
                    If longitude <> 0 And latitude <> 0 Then
                        previous2_Lon = previous1_Lon
                        previous2_Lat = previous1_Lat
                        previous2_Alt = previous1_Alt
                        previous2_Geo = previous1_Geo
                        previous1_Lon = previous0_Lon
                        previous1_Lat = previous0_Lat
                        previous1_Alt = previous0_Alt
                        previous1_Geo = previous0_Geo
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        longitude = (previous0_Lon + previous1_Lon + previous2_Lon) / 3
                        latitude = (previous0_Lat + previous1_Lat + previous2_Lat) / 3
                        altitude = (previous0_Alt + previous1_Alt + previous2_Alt) / 3
                        GeoID = (previous0_Geo + previous1_Geo + previous2_Geo) / 3
                        ' Keeps counting past 2; any value of 2 or more takes this branch.
                        buffer_counter = buffer_counter + 1
                    End If
                End If
            End If
            '************ Average the Latitude and Longitude END *************

            '{Relative Altitude}
            rel_altitude = altitude - GeoID
            '************ 2D and 3D CALCULATIONS *************
            If (measurment_number = 0) Then
                ' First line of the run: only current_ is set, so there is nothing yet to measure.
                current_Lon = longitude
                current_Lat = latitude
                current_Alt = altitude
                D2_distance = 0
                D2_speed = 0
                D3_speed = 0
                D3_distance = 0
            ElseIf previous_Lat <> 0 And previous_Lon <> 0 And current_Lat <> 0 And current_Lon <> 0 Then
                previous_Lat = current_Lat
                previous_Lon = current_Lon
                previous_Alt = current_Alt
                current_Lon = longitude
                current_Lat = latitude
                current_Alt = altitude
                '2D
                D2_distance = Math.Abs(distance(previous_Lat, previous_Lon, current_Lat, current_Lon, "K"))
                D2_distance = D2_distance * 1000
                ' Assumes 0.1 s between GGA sentences: 1.11 m gives 11.1 m/s.
                D2_speed = D2_distance / 0.1
                '3D
                D3_distance = ((D2_distance ^ 2) + ((current_Alt - previous_Alt) ^ 2)) ^ 0.5
                D3_speed = D3_distance / 0.1

            Else
                ' A zero on either side: positions still shift, but horizontal distance and speeds
                ' are set to 0.
                previous_Lat = current_Lat
                previous_Lon = current_Lon
                previous_Alt = current_Alt
                current_Lon = longitude
                current_Lat = latitude
                current_Alt = altitude
                D2_distance = 0
                D2_speed = 0
                D3_speed = 0

            End If
            ' Read at every sentence; the TextChanged handler resets unparsable input to 0, so
            ' this parse gets a number.
            If TextBox_BasicAltitude.Text <> "" Then
                basic_altitude = Double.Parse(TextBox_BasicAltitude.Text, NumberStyles.Any)
            Else
                basic_altitude = 0
            End If

            '************ 2D and 3D CALCULATIONS *************
            '************ Average the distance and SPEED*************
            Dim dateFormats As String() = {"HHmmss.fff"}
            ' The format needs exactly three fraction digits; a time such as 123519.00 throws, and
            ' the merge stops with an append error.
            temp_date = DateTime.ParseExact(parse_GPS(1), dateFormats, DateTimeFormatInfo.InvariantInfo, DateTimeStyles.None)
            ' Two-point average of distance and speed, applied only while both stored positions
            ' are non-zero; otherwise all four values are zeroed.
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon <> 0 And current_Lat <> 0 Then
                If CheckBox_MA.Checked = True Then
                    If buffer_counter = 0 Then
                        ' buffer_counter is 0 when no non-zero position has been stored since the
                        ' last restart, so the values are only recorded.
                        previous0_D2_distance = D2_distance
                        previous0_D3_distance = D3_distance
                        previous0_D2_speed = D2_speed
                        previous0_D3_speed = D3_speed
                    Else
                        previous1_D2_distance = previous0_D2_distance
                        previous1_D3_distance = previous0_D3_distance
                        previous1_D2_speed = previous0_D2_speed
                        previous1_D3_speed = previous0_D3_speed
                        previous0_D2_distance = D2_distance
                        previous0_D3_distance = D3_distance
                        previous0_D2_speed = D2_speed
                        previous0_D3_speed = D3_speed
                        ' Mean of the newest two values: speeds 10 and 12 give 11.
                        D2_distance = (previous0_D2_distance + previous1_D2_distance) / 2
                        D3_distance = (previous0_D3_distance + previous1_D3_distance) / 2
                        D2_speed = (previous0_D2_speed + previous1_D2_speed) / 2
                        D3_speed = (previous0_D3_speed + previous1_D3_speed) / 2
                    End If
                End If
            Else
                D2_distance = 0
                D2_speed = 0
                D3_speed = 0
                D3_distance = 0
            End If
            '************ Average the distance and SPEED *************
            If previous_Lat = 0 And previous_Lon = 0 And current_Lon <> 0 And current_Lat <> 0 Then
                ' previous_ empty but current_ set, the first point after a gap: acceleration is
                ' taken from a speed of 0.
                current_2D_acc_speed = D2_speed
                current_3D_acc_speed = D3_speed
                acc_2D = (D2_speed - 0) / 0.1
                acc_3D = (D3_speed - 0) / 0.1
            End If
            ' No position on either side: acceleration is 0.
            If previous_Lat = 0 And previous_Lon = 0 And current_Lon = 0 And current_Lat = 0 Then
                acc_2D = 0
                acc_3D = 0
            End If
            ' Position just lost: the stored speeds drop to 0 and acceleration is taken toward 0.
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon = 0 And current_Lat = 0 Then
                current_2D_acc_speed = 0
                current_3D_acc_speed = 0
                acc_2D = (0 - D2_speed) / 0.1
                acc_3D = (0 - D3_speed) / 0.1
            End If
            ' Normal case: change of speed over 0.1 s. Example: 11.12 then 12.12 m/s gives 10
            ' m/s².
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon <> 0 And current_Lat <> 0 Then
                previous_2D_acc_speed = current_2D_acc_speed
                previous_3D_acc_speed = current_3D_acc_speed
                current_2D_acc_speed = D2_speed
                current_3D_acc_speed = D3_speed
                acc_2D = (current_2D_acc_speed - previous_2D_acc_speed) / 0.1
                acc_3D = (current_3D_acc_speed - previous_3D_acc_speed) / 0.1
            End If

            ' Thirteen columns in header order; the invariant culture keeps a dot as separator
            ' with no grouping. Coordinates get nine decimals, the rest two. Altitude minus basic
            ' altitude fills the Altitude(Relative) column, and rel_altitude the orthometric one.
            line = temp_date.ToString("HH:mm:ss.fff") + "," + longitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + latitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + altitude.ToString("0.00", CultureInfo.InvariantCulture) + "," + GeoID.ToString("0.00", CultureInfo.InvariantCulture) + "," + rel_altitude.ToString("0.00", CultureInfo.InvariantCulture) + "," + (altitude - basic_altitude).ToString("0.00", CultureInfo.InvariantCulture) + "," + D2_distance.ToString("0.00", CultureInfo.InvariantCulture) + "," + D2_speed.ToString("0.00", CultureInfo.InvariantCulture) + "," + acc_2D.ToString("0.00", CultureInfo.InvariantCulture) + "," + D3_distance.ToString("0.00", CultureInfo.InvariantCulture) + "," + D3_speed.ToString("0.00", CultureInfo.InvariantCulture) + "," + acc_3D.ToString("0.00", CultureInfo.InvariantCulture)

        End If
    End Sub 'Parses NMEA data from the logger and some calculations
    ''' <summary>
    ''' Finds the first free MERGED_3D_n.KML and writes the header up to the open coordinates
    ''' element, so the merge only adds coordinate lines and the closing tags.
    ''' </summary>
    Public Sub CreateOutPutFile_KML()
        Try
            For i = 0 To 9999
                mergedkml = "MERGED_3D_" + i.ToString() + ".KML"
                If (File.Exists(Directory.GetCurrentDirectory() & "\LOGS\" & mergedkml)) Then
                Else
                    Exit For
                End If
            Next
            FileName = Directory.GetCurrentDirectory() & "\LOGS\" & mergedkml
            sw = File.CreateText(FileName)
            ' Must run after sw is opened and before any coordinate line.
            WriteStartKML()
            TextBox_Data.AppendText("Create Output File ... OK")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 1
        Catch e As Exception
            TextBox_Data.AppendText("Create Output File ... ERROR")
            TextBox_Data.AppendText(vbNewLine)
            TextBox_Data.AppendText("Stop")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 0
            Exit Sub
        End Try
    End Sub 'Creates an output Kml file in a subfolder of the logger's main folder LOGS. 
    'Clears buffers and sets their values to zero
    Public Sub MergeToKmlFile()
        ' Same buffer reset as the TXT merge; measurment_number is left alone because ParseGPSKml
        ' never reads it.
        buffer_counter = 0
        previous2_Lon = 0
        previous2_Lat = 0
        previous2_Alt = 0
        previous2_Geo = 0

        previous1_Lon = 0
        previous1_Lat = 0
        previous1_Alt = 0
        previous1_Geo = 0

        previous0_Lon = 0
        previous0_Lat = 0
        previous0_Alt = 0
        previous0_Geo = 0

        lat_buffer_counter0 = 0
        lat_buffer_counter1 = 0
        lat_buffer_counter2 = 0

        lon_buffer_counter0 = 0
        lon_buffer_counter1 = 0
        lon_buffer_counter2 = 0

        previous0_D2_distance = 0
        previous0_D2_speed = 0

        previous0_D3_distance = 0
        previous0_D3_speed = 0

        previous1_D2_distance = 0
        previous1_D2_speed = 0

        previous1_D3_distance = 0
        previous1_D3_speed = 0

        previous_2D_acc_speed = 0
        current_2D_acc_speed = 0

        previous_3D_acc_speed = 0
        current_3D_acc_speed = 0
        For i = StartFileNumber To EndFileNumber
            Dim sr As StreamReader = Nothing
            Try
                TempFileName = "GDL_" + i.ToString("D4") + ".LOG"
                sr = New StreamReader(StartFilePath & "\" & TempFileName)
                linecount = System.IO.File.ReadAllLines(StartFilePath & "\" & TempFileName).Length 'Check how many line has the file
                ' An empty file ends the loop, but unlike the LOG and TXT merges the closing tags
                ' below are still written.
                If (linecount = 0) Then
                    Exit For
                End If
                For j = 0 To linecount - 1
                    line = sr.ReadLine().Trim()
                    If (line.Trim() <> "") And (line.Trim() <> vbNewLine) Then
                        ParseGPSKml()
                        ' Only lines turned into coordinates are written; every other sentence is
                        ' dropped.
                        If kml_check = 1 Then sw.WriteLine(line)
                    End If
                Next
                FileCheck = 1
                sr.Close()
                TextBox_Data.AppendText("Append " + TempFileName + " ... OK")
                TextBox_Data.AppendText(vbNewLine)
            Catch e As Exception
                If sr IsNot Nothing Then sr.Close()
                ' On failure the file is closed without the closing tags.
                sw.Close()
                TextBox_Data.AppendText("Append " + TempFileName + " ... ERROR")
                TextBox_Data.AppendText(vbNewLine)
                TextBox_Data.AppendText("Stop")
                TextBox_Data.AppendText(vbNewLine)
                FileCheck = 0
                Exit Sub
            End Try
        Next
        ' Closes the coordinates, LineString, Placemark, Document and kml elements that
        ' WriteStartKML opened.
        temp_string = "        </coordinates>" + vbNewLine + "      </LineString>" + vbNewLine + "    </Placemark>" + vbNewLine + "  </Document>" + vbNewLine + "</kml>"
        sw.WriteLine(temp_string)
        sw.Close()
    End Sub 'Merge all the files from start to finish
    ''' <summary>
    ''' Header for the 3D track: one styled Placemark whose LineString uses absolute altitudes with
    ''' extrude and tessellate, left open at coordinates for the merge to fill.
    ''' </summary>
    Public Sub WriteStartKML()
        temp_string = "<?xml version=""1.0"" encoding=""UTF-8""?>" + vbNewLine + "<kml xmlns=""http://www.opengis.net/kml/2.2"">" + vbNewLine + "  <Document>" + vbNewLine + "    <name>RC HS GPS LOGGER</name>" + vbNewLine + "    <description></description>" + vbNewLine + "    <Style id=""yellowLineGreenPoly"">" + vbNewLine + "      <LineStyle>" + vbNewLine + "        <color>7f00ffff</color>" + vbNewLine + "        <width>4</width>" + vbNewLine + "      </LineStyle>" + vbNewLine + "      <PolyStyle>" + vbNewLine + "        <color>7f00ff00</color>" + vbNewLine + "      </PolyStyle>" + vbNewLine + "    </Style>" + vbNewLine + "    <Placemark>" + vbNewLine + "      <name>3D</name>" + vbNewLine + "      <description></description>" + vbNewLine + "      <styleUrl>#yellowLineGreenPoly</styleUrl>" + vbNewLine + "      <LineString>" + vbNewLine + "        <extrude>1</extrude>" + vbNewLine + "        <tessellate>1</tessellate>" + vbNewLine + "        <altitudeMode>absolute</altitudeMode>" + vbNewLine + "        <coordinates>"
        sw.WriteLine(temp_string)
    End Sub 'Write the header of a kml file 3D absolute
    ''' <summary>
    ''' Same parsing and moving average as ParseGPSTxt. The speed and acceleration fields it updates
    ''' are not part of its output; only longitude, latitude and altitude reach line.
    ''' </summary>
    Public Sub ParseGPSKml()
        line = line.Trim()
        ' Cleared first, so the caller skips any line that is not a usable GGA position.
        kml_check = 0
        If (Microsoft.VisualBasic.Left(line, 1) = "$") And (Mid(line, 4, 3) = "GGA") Then
            parse_GPS = line.Split(GPS_parse_separator, StringSplitOptions.None)

            '************ Parse Latitude and Longitude *************
            If parse_GPS(2) <> "" Then
                ' Example: 4807.038 gives 48 and 07.038, so 48 + 7.038/60 = 48.1173.
                lat_degrees_string = Mid(parse_GPS(2), 1, 2)
                lat_minutes_string = Mid(parse_GPS(2), 3, 9)
                lat1 = Double.Parse(lat_degrees_string)
                lat2 = Double.Parse(lat_minutes_string)
                latitude = lat1 + (lat2 / 60)
                If parse_GPS(3) = "N" Then
                    latitude = latitude
                Else
                    latitude = -latitude
                End If
            Else
                latitude = 0
            End If

            If parse_GPS(4) <> "" Then
                ' Example: 01131.000 gives 011 and 31.000, so 11 + 31/60 = 11.516667.
                lon_degrees_string = Mid(parse_GPS(4), 1, 3)
                lon_minutes_string = Mid(parse_GPS(4), 4, 10)
                lon1 = Double.Parse(lon_degrees_string)
                lon2 = Double.Parse(lon_minutes_string)
                longitude = lon1 + (lon2 / 60)
                If parse_GPS(5) = "E" Then
                    longitude = longitude
                Else
                    longitude = -longitude
                End If
            Else
                longitude = 0
            End If
            '{Altitude}
            If parse_GPS(9) <> "" Then
                ' Field 11 is not read in this parser, so the averaging uses GeoID as it stands.
                altitude = Double.Parse(parse_GPS(9))
            Else
                altitude = 0
            End If
            '************ Parse Latitude and Longitude END *************


            '************ Average the Latitude and Longitude *************
            If CheckBox_MA.Checked = True Then
                ' moving average of 3 to reduce noise
                lon_buffer_counter2 = lon_buffer_counter1
                lon_buffer_counter1 = lon_buffer_counter0
                lon_buffer_counter0 = longitude
                lat_buffer_counter2 = lat_buffer_counter1
                lat_buffer_counter1 = lat_buffer_counter0
                lat_buffer_counter0 = latitude
                ' Three empty positions in a row restart the average, as in ParseGPSTxt.
                If lon_buffer_counter2 = 0 And lon_buffer_counter1 = 0 And lon_buffer_counter0 = 0 And lat_buffer_counter2 = 0 And lat_buffer_counter1 = 0 And lat_buffer_counter0 = 0 Then buffer_counter = 0
                If buffer_counter = 0 Then
                    If longitude <> 0 And latitude <> 0 Then
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        buffer_counter = buffer_counter + 1
                    End If
                ElseIf buffer_counter = 1 Then
                    If longitude <> 0 And latitude <> 0 Then
                        previous1_Lon = previous0_Lon
                        previous1_Lat = previous0_Lat
                        previous1_Alt = previous0_Alt
                        previous1_Geo = previous0_Geo
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        longitude = (previous0_Lon + previous1_Lon) / 2
                        latitude = (previous0_Lat + previous1_Lat) / 2
                        altitude = (previous0_Alt + previous1_Alt) / 2
                        GeoID = (previous0_Geo + previous1_Geo) / 2
                        buffer_counter = buffer_counter + 1
                    End If

                Else
                    If longitude <> 0 And latitude <> 0 Then
                        previous2_Lon = previous1_Lon
                        previous2_Lat = previous1_Lat
                        previous2_Alt = previous1_Alt
                        previous2_Geo = previous1_Geo
                        previous1_Lon = previous0_Lon
                        previous1_Lat = previous0_Lat
                        previous1_Alt = previous0_Alt
                        previous1_Geo = previous0_Geo
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        longitude = (previous0_Lon + previous1_Lon + previous2_Lon) / 3
                        latitude = (previous0_Lat + previous1_Lat + previous2_Lat) / 3
                        altitude = (previous0_Alt + previous1_Alt + previous2_Alt) / 3
                        GeoID = (previous0_Geo + previous1_Geo + previous2_Geo) / 3
                        buffer_counter = buffer_counter + 1
                    End If
                End If
            End If
            '************ Average the Latitude and Longitude END *************
            If CheckBox_MA.Checked = True Then
                ' Same two-point distance and speed history as the TXT parser, but without its
                ' test on the stored positions.
                If buffer_counter = 0 Then
                    previous0_D2_distance = D2_distance
                    previous0_D3_distance = D3_distance
                    previous0_D2_speed = D2_speed
                    previous0_D3_speed = D3_speed
                Else
                    previous1_D2_distance = previous0_D2_distance
                    previous1_D3_distance = previous0_D3_distance
                    previous1_D2_speed = previous0_D2_speed
                    previous1_D3_speed = previous0_D3_speed
                    previous0_D2_distance = D2_distance
                    previous0_D3_distance = D3_distance
                    previous0_D2_speed = D2_speed
                    previous0_D3_speed = D3_speed
                    D2_distance = (previous0_D2_distance + previous1_D2_distance) / 2
                    D3_distance = (previous0_D3_distance + previous1_D3_distance) / 2
                    D2_speed = (previous0_D2_speed + previous1_D2_speed) / 2
                    D3_speed = (previous0_D3_speed + previous1_D3_speed) / 2
                End If
            End If
            '************ Average the distance and SPEED END*************

            If previous_Lat = 0 And previous_Lon = 0 And current_Lon <> 0 And current_Lat <> 0 Then
                current_2D_acc_speed = D2_speed
                current_3D_acc_speed = D3_speed
                acc_2D = (D2_speed - 0) / 0.1
                acc_3D = (D3_speed - 0) / 0.1
            End If
            If previous_Lat = 0 And previous_Lon = 0 And current_Lon = 0 And current_Lat = 0 Then
                acc_2D = 0
                acc_3D = 0
            End If
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon = 0 And current_Lat = 0 Then
                current_2D_acc_speed = 0
                current_3D_acc_speed = 0
                acc_2D = (0 - D2_speed) / 0.1
                acc_3D = (0 - D3_speed) / 0.1
            End If
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon <> 0 And current_Lat <> 0 Then
                previous_2D_acc_speed = current_2D_acc_speed
                previous_3D_acc_speed = current_3D_acc_speed
                current_2D_acc_speed = D2_speed
                current_3D_acc_speed = D3_speed
                acc_2D = (current_2D_acc_speed - previous_2D_acc_speed) / 0.1
                acc_3D = (current_3D_acc_speed - previous_3D_acc_speed) / 0.1
            End If

            ' Either coordinate zero drops the position, so points lying exactly on the equator or
            ' the prime meridian are left out too.
            If longitude = 0 Or latitude = 0 Then
                kml_check = 0
            Else
                kml_check = 1
                ' Indented to sit under the coordinates element; KML lists longitude first, then
                ' latitude, then altitude.
                line = "          " + longitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + latitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + altitude.ToString("0.00", CultureInfo.InvariantCulture)
            End If
        End If
    End Sub 'Parses NMEA data from the logger
    ''' <summary>
    ''' Same as the 3D creator with MERGED_2D_n.KML and the ground-clamped header.
    ''' </summary>
    Public Sub CreateOutPutFile_KML_2D()
        Try
            For i = 0 To 9999
                mergedkml = "MERGED_2D_" + i.ToString() + ".KML"
                If (File.Exists(Directory.GetCurrentDirectory() & "\LOGS\" & mergedkml)) Then
                Else
                    Exit For
                End If
            Next
            FileName = Directory.GetCurrentDirectory() & "\LOGS\" & mergedkml
            sw = File.CreateText(FileName)
            WriteStartKML_2D()
            TextBox_Data.AppendText("Create Output File ... OK")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 1
        Catch e As Exception
            TextBox_Data.AppendText("Create Output File ... ERROR")
            TextBox_Data.AppendText(vbNewLine)
            TextBox_Data.AppendText("Stop")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 0
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Same reset and file walk as MergeToKmlFile, with ParseGPSKml_2D as the parser.
    ''' </summary>
    Public Sub MergeToKmlFile_2D()
        buffer_counter = 0
        previous2_Lon = 0
        previous2_Lat = 0
        previous2_Alt = 0
        previous2_Geo = 0

        previous1_Lon = 0
        previous1_Lat = 0
        previous1_Alt = 0
        previous1_Geo = 0

        previous0_Lon = 0
        previous0_Lat = 0
        previous0_Alt = 0
        previous0_Geo = 0

        lat_buffer_counter0 = 0
        lat_buffer_counter1 = 0
        lat_buffer_counter2 = 0

        lon_buffer_counter0 = 0
        lon_buffer_counter1 = 0
        lon_buffer_counter2 = 0

        previous0_D2_distance = 0
        previous0_D2_speed = 0

        previous0_D3_distance = 0
        previous0_D3_speed = 0

        previous1_D2_distance = 0
        previous1_D2_speed = 0

        previous1_D3_distance = 0
        previous1_D3_speed = 0

        previous_2D_acc_speed = 0
        current_2D_acc_speed = 0

        previous_3D_acc_speed = 0
        current_3D_acc_speed = 0

        For i = StartFileNumber To EndFileNumber
            Dim sr As StreamReader = Nothing
            Try
                TempFileName = "GDL_" + i.ToString("D4") + ".LOG"
                sr = New StreamReader(StartFilePath & "\" & TempFileName)
                linecount = System.IO.File.ReadAllLines(StartFilePath & "\" & TempFileName).Length 'Check how many line has the file
                ' An empty file ends the loop; the closing tags are still written.
                If (linecount = 0) Then
                    Exit For
                End If
                For j = 0 To linecount - 1
                    line = sr.ReadLine().Trim()
                    If (line.Trim() <> "") And (line.Trim() <> vbNewLine) Then
                        ParseGPSKml_2D()
                        ' Only coordinate lines are written, one per usable position.
                        If kml_check = 1 Then sw.WriteLine(line)
                    End If
                Next
                FileCheck = 1
                sr.Close()
                TextBox_Data.AppendText("Append " + TempFileName + " ... OK")
                TextBox_Data.AppendText(vbNewLine)
            Catch e As Exception
                If sr IsNot Nothing Then sr.Close()
                sw.Close()
                TextBox_Data.AppendText("Append " + TempFileName + " ... ERROR")
                TextBox_Data.AppendText(vbNewLine)
                TextBox_Data.AppendText("Stop")
                TextBox_Data.AppendText(vbNewLine)
                FileCheck = 0
                Exit Sub
            End Try
        Next
        ' Closes every element WriteStartKML_2D opened.
        temp_string = "        </coordinates>" + vbNewLine + "      </LineString>" + vbNewLine + "    </Placemark>" + vbNewLine + "  </Document>" + vbNewLine + "</kml>"
        sw.WriteLine(temp_string)
        sw.Close()
    End Sub
    ''' <summary>
    ''' clampToGround makes viewers ignore the altitude in each coordinate, so the line lies on the
    ''' terrain, and tessellate lets it follow the ground between points.
    ''' </summary>
    Public Sub WriteStartKML_2D()
        temp_string = "<?xml version=""1.0"" encoding=""UTF-8""?>" + vbNewLine + "<kml xmlns=""http://www.opengis.net/kml/2.2"">" + vbNewLine + "  <Document>" + vbNewLine + "    <name>RC HS GPS LOGGER</name>" + vbNewLine + "    <description></description>" + vbNewLine + "    <Style id=""yellowLineGreenPoly"">" + vbNewLine + "      <LineStyle>" + vbNewLine + "        <color>7f00ffff</color>" + vbNewLine + "        <width>4</width>" + vbNewLine + "      </LineStyle>" + vbNewLine + "      <PolyStyle>" + vbNewLine + "        <color>7f00ff00</color>" + vbNewLine + "      </PolyStyle>" + vbNewLine + "    </Style>" + vbNewLine + "    <Placemark>" + vbNewLine + "      <name>2D</name>" + vbNewLine + "      <description></description>" + vbNewLine + "      <styleUrl>#yellowLineGreenPoly</styleUrl>" + vbNewLine + "      <LineString>" + vbNewLine + "        <extrude>1</extrude>" + vbNewLine + "        <tessellate>1</tessellate>" + vbNewLine + "        <altitudeMode>clampToGround</altitudeMode>" + vbNewLine + "        <coordinates>"
        sw.WriteLine(temp_string)
    End Sub
    ''' <summary>
    ''' Same steps as ParseGPSKml. The altitude is still written into each coordinate, but the
    ''' clampToGround header makes viewers ignore it.
    ''' </summary>
    Public Sub ParseGPSKml_2D()
        line = line.Trim()
        kml_check = 0
        If (Microsoft.VisualBasic.Left(line, 1) = "$") And (Mid(line, 4, 3) = "GGA") Then
            parse_GPS = line.Split(GPS_parse_separator, StringSplitOptions.None)

            '************ Parse Latitude and Longitude *************
            If parse_GPS(2) <> "" Then
                ' Degrees and minutes split as in the other parsers: two degree digits for
                ' latitude, three for longitude.
                lat_degrees_string = Mid(parse_GPS(2), 1, 2)
                lat_minutes_string = Mid(parse_GPS(2), 3, 9)
                lat1 = Double.Parse(lat_degrees_string)
                lat2 = Double.Parse(lat_minutes_string)
                latitude = lat1 + (lat2 / 60)
                If parse_GPS(3) = "N" Then
                    latitude = latitude
                Else
                    latitude = -latitude
                End If
            Else
                latitude = 0
            End If

            If parse_GPS(4) <> "" Then
                lon_degrees_string = Mid(parse_GPS(4), 1, 3)
                lon_minutes_string = Mid(parse_GPS(4), 4, 10)
                lon1 = Double.Parse(lon_degrees_string)
                lon2 = Double.Parse(lon_minutes_string)
                longitude = lon1 + (lon2 / 60)
                If parse_GPS(5) = "E" Then
                    longitude = longitude
                Else
                    longitude = -longitude
                End If
            Else
                longitude = 0
            End If
            '{Altitude}
            If parse_GPS(9) <> "" Then
                altitude = Double.Parse(parse_GPS(9))
            Else
                altitude = 0
            End If

            '************ Parse Latitude and Longitude END *************


            '************ Average the Latitude and Longitude *************
            If CheckBox_MA.Checked = True Then
                ' moving average of 3 to reduce noise
                lon_buffer_counter2 = lon_buffer_counter1
                lon_buffer_counter1 = lon_buffer_counter0
                lon_buffer_counter0 = longitude
                lat_buffer_counter2 = lat_buffer_counter1
                lat_buffer_counter1 = lat_buffer_counter0
                lat_buffer_counter0 = latitude
                ' Three empty positions in a row restart the average.
                If lon_buffer_counter2 = 0 And lon_buffer_counter1 = 0 And lon_buffer_counter0 = 0 And lat_buffer_counter2 = 0 And lat_buffer_counter1 = 0 And lat_buffer_counter0 = 0 Then buffer_counter = 0
                If buffer_counter = 0 Then
                    If longitude <> 0 And latitude <> 0 Then
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        buffer_counter = buffer_counter + 1
                    End If
                ElseIf buffer_counter = 1 Then
                    If longitude <> 0 And latitude <> 0 Then
                        previous1_Lon = previous0_Lon
                        previous1_Lat = previous0_Lat
                        previous1_Alt = previous0_Alt
                        previous1_Geo = previous0_Geo
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        longitude = (previous0_Lon + previous1_Lon) / 2
                        latitude = (previous0_Lat + previous1_Lat) / 2
                        altitude = (previous0_Alt + previous1_Alt) / 2
                        GeoID = (previous0_Geo + previous1_Geo) / 2
                        buffer_counter = buffer_counter + 1
                    End If

                Else
                    If longitude <> 0 And latitude <> 0 Then
                        previous2_Lon = previous1_Lon
                        previous2_Lat = previous1_Lat
                        previous2_Alt = previous1_Alt
                        previous2_Geo = previous1_Geo
                        previous1_Lon = previous0_Lon
                        previous1_Lat = previous0_Lat
                        previous1_Alt = previous0_Alt
                        previous1_Geo = previous0_Geo
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        longitude = (previous0_Lon + previous1_Lon + previous2_Lon) / 3
                        latitude = (previous0_Lat + previous1_Lat + previous2_Lat) / 3
                        altitude = (previous0_Alt + previous1_Alt + previous2_Alt) / 3
                        GeoID = (previous0_Geo + previous1_Geo + previous2_Geo) / 3
                        buffer_counter = buffer_counter + 1
                    End If
                End If
            End If
            '************ Average the Latitude and Longitude END *************
            If CheckBox_MA.Checked = True Then
                ' The two-point speed history is kept although this parser writes no speeds.
                If buffer_counter = 0 Then
                    previous0_D2_distance = D2_distance
                    previous0_D3_distance = D3_distance
                    previous0_D2_speed = D2_speed
                    previous0_D3_speed = D3_speed
                Else
                    previous1_D2_distance = previous0_D2_distance
                    previous1_D3_distance = previous0_D3_distance
                    previous1_D2_speed = previous0_D2_speed
                    previous1_D3_speed = previous0_D3_speed
                    previous0_D2_distance = D2_distance
                    previous0_D3_distance = D3_distance
                    previous0_D2_speed = D2_speed
                    previous0_D3_speed = D3_speed
                    D2_distance = (previous0_D2_distance + previous1_D2_distance) / 2
                    D3_distance = (previous0_D3_distance + previous1_D3_distance) / 2
                    D2_speed = (previous0_D2_speed + previous1_D2_speed) / 2
                    D3_speed = (previous0_D3_speed + previous1_D3_speed) / 2
                End If
            End If
            '************ Average the distance and SPEED END*************

            If previous_Lat = 0 And previous_Lon = 0 And current_Lon <> 0 And current_Lat <> 0 Then
                current_2D_acc_speed = D2_speed
                current_3D_acc_speed = D3_speed
                acc_2D = (D2_speed - 0) / 0.1
                acc_3D = (D3_speed - 0) / 0.1
            End If
            If previous_Lat = 0 And previous_Lon = 0 And current_Lon = 0 And current_Lat = 0 Then
                acc_2D = 0
                acc_3D = 0
            End If
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon = 0 And current_Lat = 0 Then
                current_2D_acc_speed = 0
                current_3D_acc_speed = 0
                acc_2D = (0 - D2_speed) / 0.1
                acc_3D = (0 - D3_speed) / 0.1
            End If
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon <> 0 And current_Lat <> 0 Then
                previous_2D_acc_speed = current_2D_acc_speed
                previous_3D_acc_speed = current_3D_acc_speed
                current_2D_acc_speed = D2_speed
                current_3D_acc_speed = D3_speed
                acc_2D = (current_2D_acc_speed - previous_2D_acc_speed) / 0.1
                acc_3D = (current_3D_acc_speed - previous_3D_acc_speed) / 0.1
            End If

            ' A zero coordinate drops the position from the track.
            If longitude = 0 Or latitude = 0 Then
                kml_check = 0
            Else
                kml_check = 1
                line = "          " + longitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + latitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + altitude.ToString("0.00", CultureInfo.InvariantCulture)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens an intermediate MERGED_3D_n.KML with the gx header; it shares numbering with the plain
    ''' 3D KML outputs and is deleted once packed.
    ''' </summary>
    Public Sub CreateOutPutFile_KMZ()
        Try
            For i = 0 To 9999
                mergedkml = "MERGED_3D_" + i.ToString() + ".KML"
                If (File.Exists(Directory.GetCurrentDirectory() & "\LOGS\" & mergedkml)) Then
                Else
                    Exit For
                End If
            Next
            FileName = Directory.GetCurrentDirectory() & "\LOGS\" & mergedkml
            sw = File.CreateText(FileName)
            WriteStartKMZ()
            TextBox_Data.AppendText("Create Output File ... OK")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 1
        Catch e As Exception
            TextBox_Data.AppendText("Create Output File ... ERROR")
            TextBox_Data.AppendText(vbNewLine)
            TextBox_Data.AppendText("Stop")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 0
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Writes the track, then a balloon style and one Placemark per position, closes the KML, and
    ''' packs it with point.png into the first free MERGED_3D_n.KMZ.
    ''' </summary>
    Public Sub MergeToKmzFile()
        ' Same buffer reset as the other parsing merges.
        buffer_counter = 0
        previous2_Lon = 0
        previous2_Lat = 0
        previous2_Alt = 0
        previous2_Geo = 0

        previous1_Lon = 0
        previous1_Lat = 0
        previous1_Alt = 0
        previous1_Geo = 0

        previous0_Lon = 0
        previous0_Lat = 0
        previous0_Alt = 0
        previous0_Geo = 0

        lat_buffer_counter0 = 0
        lat_buffer_counter1 = 0
        lat_buffer_counter2 = 0

        lon_buffer_counter0 = 0
        lon_buffer_counter1 = 0
        lon_buffer_counter2 = 0

        previous0_D2_distance = 0
        previous0_D2_speed = 0

        previous0_D3_distance = 0
        previous0_D3_speed = 0

        previous1_D2_distance = 0
        previous1_D2_speed = 0

        previous1_D3_distance = 0
        previous1_D3_speed = 0

        previous_2D_acc_speed = 0
        current_2D_acc_speed = 0

        previous_3D_acc_speed = 0
        current_3D_acc_speed = 0
        ' Back to a single empty slot; each written position appends one Placemark.
        ReDim points_string(0)
        ' ParseGPSKmz uses 0 to seed the distance pair on the first line.
        measurment_number = 0
        For i = StartFileNumber To EndFileNumber
            Dim sr As StreamReader = Nothing
            Try
                TempFileName = "GDL_" + i.ToString("D4") + ".LOG"
                sr = New StreamReader(StartFilePath & "\" & TempFileName)
                linecount = System.IO.File.ReadAllLines(StartFilePath & "\" & TempFileName).Length 'Check how many line has the file
                If (linecount = 0) Then
                    ' An empty file ends the loop; the points gathered so far are still written
                    ' and packed.
                    Exit For
                End If
                For j = 0 To linecount - 1
                    line = sr.ReadLine().Trim()
                    If (line.Trim() <> "") And (line.Trim() <> vbNewLine) Then
                        ParseGPSKmz()
                        ' Counted after parsing, so the first non-blank line is seen with 0.
                        measurment_number = measurment_number + 1
                        ' The coordinate line goes to the track now; the matching Placemark waits
                        ' in points_string.
                        If kml_check = 1 Then sw.WriteLine(line)
                    End If
                Next
                FileCheck = 1
                sr.Close()
                TextBox_Data.AppendText("Append " + TempFileName + " ... OK")
                TextBox_Data.AppendText(vbNewLine)
            Catch e As Exception
                If sr IsNot Nothing Then sr.Close()
                ' On failure the KML stays unclosed and no KMZ is made.
                sw.Close()
                TextBox_Data.AppendText("Append " + TempFileName + " ... ERROR")
                TextBox_Data.AppendText(vbNewLine)
                TextBox_Data.AppendText("Stop")
                TextBox_Data.AppendText(vbNewLine)
                FileCheck = 0
                Exit Sub
            End Try
        Next
        ' Closes only the track Placemark; the Document stays open for the style and the point
        ' placemarks.
        temp_string = "        </coordinates>" + vbNewLine + "      </LineString>" + vbNewLine + "    </Placemark>"
        sw.WriteLine(temp_string)
        ' Each $[name] in the balloon text is filled by the viewer from the Data element of the
        ' same name, so these names must match the ones ParseGPSKmz builds, spaces included. The
        ' icon href points to point.png packed alongside.
        temp_string = "   <Style id=""Balloon_Style"">" + vbNewLine + "       <IconStyle> <Icon> <href>point.png</href> </Icon></IconStyle>" + vbNewLine + "       <BalloonStyle>" + vbNewLine + "           <text>" + vbNewLine + "               <![CDATA[" + vbNewLine + "                   UTC: $[UTC]" + vbNewLine + "                   Altitude(Abs): $[Height]" + vbNewLine + "                   2D Speed: $[2D_Speed]" + vbNewLine + "                   3D Speed: $[3D Speed]" + vbNewLine + "                   2D Acceleration: $[2D_ACC]" + vbNewLine + "                   3D Acceleration: $[3D ACC]" + vbNewLine + "               ]]>" + vbNewLine + "           </text>" + vbNewLine + "       </BalloonStyle>" + vbNewLine + "   </Style>"
        sw.WriteLine(temp_string)
        ' Slot 0 is the empty initial entry and is written as a blank line.
        For k = 0 To UBound(points_string)
            sw.WriteLine(points_string(k))
        Next
        ' Closes Document and kml after the placemarks.
        WriteEndKMZ()
        ' Closed before packing so every line is flushed to disk.
        sw.Close() 'close the old kml file
        ' Same first-free-name search as the creators, over MERGED_3D_n.KMZ.
        For i = 0 To 9999 'Find a new name for the KMZ file
            KMZFilePath = "MERGED_3D_" + i.ToString() + ".KMZ"
            If (File.Exists(Directory.GetCurrentDirectory() & "\LOGS\" & KMZFilePath)) Then
            Else
                Exit For
            End If
        Next
        ' Set before packing so the handler's message names the package.
        mergedkmz = KMZFilePath
        KMZFilePath = Directory.GetCurrentDirectory() & "\LOGS\" & mergedkmz
        'Open a compressed package
        Dim zp As Package
        ' OpenOrCreate on a name the search found free creates a new package. Nothing in the
        ' packing steps catches an exception, and point.png must exist in the working directory.
        zp = Package.Open(KMZFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        ' Call the AddToArchive function to add the selected file.
        AddToArchive(zp, FileName)
        ' Add the point icon from the program's folder to the archive
        AddToArchive(zp, Directory.GetCurrentDirectory() + "\point.png")
        ' Close the file.
        zp.Close()
        ' Delete the original kml file
        File.Delete(Directory.GetCurrentDirectory() & "\LOGS\" & mergedkml)

    End Sub 'Merge all the files from start to finish
    ''' <summary>
    ''' Same 3D header as WriteStartKML, plus the gx extension namespace declaration.
    ''' </summary>
    Public Sub WriteStartKMZ()
        temp_string = "<?xml version=""1.0"" encoding=""UTF-8""?>" + vbNewLine + "<kml xmlns=""http://www.opengis.net/kml/2.2""" + vbNewLine + "xmlns:gx=""http://www.google.com/kml/ext/2.2"">" + vbNewLine + "  <Document>" + vbNewLine + "    <name>RC HS GPS LOGGER</name>" + vbNewLine + "    <description></description>" + vbNewLine + "    <Style id=""yellowLineGreenPoly"">" + vbNewLine + "      <LineStyle>" + vbNewLine + "        <color>7f00ffff</color>" + vbNewLine + "        <width>4</width>" + vbNewLine + "      </LineStyle>" + vbNewLine + "      <PolyStyle>" + vbNewLine + "        <color>7f00ff00</color>" + vbNewLine + "      </PolyStyle>" + vbNewLine + "    </Style>" + vbNewLine + "    <Placemark>" + vbNewLine + "      <name>3D</name>" + vbNewLine + "      <description></description>" + vbNewLine + "      <styleUrl>#yellowLineGreenPoly</styleUrl>" + vbNewLine + "      <LineString>" + vbNewLine + "        <extrude>1</extrude>" + vbNewLine + "        <tessellate>1</tessellate>" + vbNewLine + "        <altitudeMode>absolute</altitudeMode>" + vbNewLine + "        <coordinates>"
        sw.WriteLine(temp_string)
    End Sub
    ''' <summary>
    ''' Closes Document and kml; the merge closed the track Placemark before the point placemarks
    ''' were written.
    ''' </summary>
    Public Sub WriteEndKMZ()
        temp_string = "  </Document>" + vbNewLine + "</kml>"
        sw.WriteLine(temp_string)
    End Sub
    ''' <summary>
    ''' The full ParseGPSTxt pipeline: parse, average, distance, speed, acceleration. The output is
    ''' a coordinate line plus a stored point Placemark that carries the same values in its balloon
    ''' data.
    ''' </summary>
    Public Sub ParseGPSKmz()
        line = line.Trim()
        kml_check = 0
        If (Microsoft.VisualBasic.Left(line, 1) = "$") And (Mid(line, 4, 3) = "GGA") Then
            parse_GPS = line.Split(GPS_parse_separator, StringSplitOptions.None)

            '************ Parse Latitude and Longitude *************
            If parse_GPS(2) <> "" Then
                ' Example: 5130.500 gives 51 + 30.5/60 = 51.508333.
                lat_degrees_string = Mid(parse_GPS(2), 1, 2)
                lat_minutes_string = Mid(parse_GPS(2), 3, 9)
                lat1 = Double.Parse(lat_degrees_string)
                lat2 = Double.Parse(lat_minutes_string)
                latitude = lat1 + (lat2 / 60)
                If parse_GPS(3) = "N" Then
                    latitude = latitude
                Else
                    latitude = -latitude
                End If
            Else
                latitude = 0
            End If

            If parse_GPS(4) <> "" Then
                ' Example: 00007.200 gives 7.2/60 = 0.12 before the sign is applied.
                lon_degrees_string = Mid(parse_GPS(4), 1, 3)
                lon_minutes_string = Mid(parse_GPS(4), 4, 10)
                lon1 = Double.Parse(lon_degrees_string)
                lon2 = Double.Parse(lon_minutes_string)
                longitude = lon1 + (lon2 / 60)
                If parse_GPS(5) = "E" Then
                    longitude = longitude
                Else
                    longitude = -longitude
                End If
            Else
                longitude = 0
            End If
            '{Altitude}
            If parse_GPS(9) <> "" Then
                altitude = Double.Parse(parse_GPS(9))
            Else
                altitude = 0
            End If
            '{GeoID}
            If parse_GPS(11) <> "" Then
                GeoID = Double.Parse(parse_GPS(11))
            Else
                GeoID = 0
            End If
            '************ Parse Latitude and Longitude END *************


            '************ Average the Latitude and Longitude *************
            If CheckBox_MA.Checked = True Then
                ' moving average of 3 to reduce noise
                lon_buffer_counter2 = lon_buffer_counter1
                lon_buffer_counter1 = lon_buffer_counter0
                lon_buffer_counter0 = longitude
                lat_buffer_counter2 = lat_buffer_counter1
                lat_buffer_counter1 = lat_buffer_counter0
                lat_buffer_counter0 = latitude
                ' Three empty positions in a row restart the average.
                If lon_buffer_counter2 = 0 And lon_buffer_counter1 = 0 And lon_buffer_counter0 = 0 And lat_buffer_counter2 = 0 And lat_buffer_counter1 = 0 And lat_buffer_counter0 = 0 Then buffer_counter = 0
                If buffer_counter = 0 Then
                    If longitude <> 0 And latitude <> 0 Then
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        buffer_counter = buffer_counter + 1
                    End If
                ElseIf buffer_counter = 1 Then
                    If longitude <> 0 And latitude <> 0 Then
                        previous1_Lon = previous0_Lon
                        previous1_Lat = previous0_Lat
                        previous1_Alt = previous0_Alt
                        previous1_Geo = previous0_Geo
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        longitude = (previous0_Lon + previous1_Lon) / 2
                        latitude = (previous0_Lat + previous1_Lat) / 2
                        altitude = (previous0_Alt + previous1_Alt) / 2
                        GeoID = (previous0_Geo + previous1_Geo) / 2
                        buffer_counter = buffer_counter + 1
                    End If

                Else
                    If longitude <> 0 And latitude <> 0 Then
                        previous2_Lon = previous1_Lon
                        previous2_Lat = previous1_Lat
                        previous2_Alt = previous1_Alt
                        previous2_Geo = previous1_Geo
                        previous1_Lon = previous0_Lon
                        previous1_Lat = previous0_Lat
                        previous1_Alt = previous0_Alt
                        previous1_Geo = previous0_Geo
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        longitude = (previous0_Lon + previous1_Lon + previous2_Lon) / 3
                        latitude = (previous0_Lat + previous1_Lat + previous2_Lat) / 3
                        altitude = (previous0_Alt + previous1_Alt + previous2_Alt) / 3
                        GeoID = (previous0_Geo + previous1_Geo + previous2_Geo) / 3
                        buffer_counter = buffer_counter + 1
                    End If
                End If
            End If
            '************ Average the Latitude and Longitude END *************

            '{Relative Altitude}
            rel_altitude = altitude - GeoID
            '************ 2D and 3D CALCULATIONS *************
            If (measurment_number = 0) Then
                ' First line of the run only seeds current_; measuring starts two usable positions
                ' later.
                current_Lon = longitude
                current_Lat = latitude
                current_Alt = altitude
                D2_distance = 0
                D2_speed = 0
                D3_speed = 0
            ElseIf previous_Lat <> 0 And previous_Lon <> 0 And current_Lat <> 0 And current_Lon <> 0 Then
                previous_Lat = current_Lat
                previous_Lon = current_Lon
                previous_Alt = current_Alt
                current_Lon = longitude
                current_Lat = latitude
                current_Alt = altitude
                '2D
                D2_distance = Math.Abs(distance(previous_Lat, previous_Lon, current_Lat, current_Lon, "K"))
                D2_distance = D2_distance * 1000
                D2_speed = D2_distance / 0.1
                '3D
                D3_distance = ((D2_distance ^ 2) + ((current_Alt - previous_Alt) ^ 2)) ^ 0.5
                D3_speed = D3_distance / 0.1

            Else
                ' A zero on either side: positions shift, and the horizontal values are zeroed.
                previous_Lat = current_Lat
                previous_Lon = current_Lon
                previous_Alt = current_Alt
                current_Lon = longitude
                current_Lat = latitude
                current_Alt = altitude
                D2_distance = 0
                D2_speed = 0
                D3_speed = 0

            End If

            '************ 2D and 3D CALCULATIONS *************
            '************ Average the distance and SPEED*************
            Dim dateFormats As String() = {"HHmmss.fff"}
            ' Only the time is used; the same three-digit fraction format is required as in the
            ' TXT parser.
            temp_date = DateTime.ParseExact(parse_GPS(1), dateFormats, DateTimeFormatInfo.InvariantInfo, DateTimeStyles.None)
            ' Two-point distance and speed average, applied only while both stored positions are
            ' non-zero.
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon <> 0 And current_Lat <> 0 Then
                If CheckBox_MA.Checked = True Then
                    If buffer_counter = 0 Then
                        previous0_D2_distance = D2_distance
                        previous0_D3_distance = D3_distance
                        previous0_D2_speed = D2_speed
                        previous0_D3_speed = D3_speed
                    Else
                        previous1_D2_distance = previous0_D2_distance
                        previous1_D3_distance = previous0_D3_distance
                        previous1_D2_speed = previous0_D2_speed
                        previous1_D3_speed = previous0_D3_speed
                        previous0_D2_distance = D2_distance
                        previous0_D3_distance = D3_distance
                        previous0_D2_speed = D2_speed
                        previous0_D3_speed = D3_speed
                        D2_distance = (previous0_D2_distance + previous1_D2_distance) / 2
                        D3_distance = (previous0_D3_distance + previous1_D3_distance) / 2
                        D2_speed = (previous0_D2_speed + previous1_D2_speed) / 2
                        D3_speed = (previous0_D3_speed + previous1_D3_speed) / 2
                    End If
                End If
            Else
                D2_distance = 0
                D2_speed = 0
                D3_speed = 0
                D3_distance = 0
            End If
            '************ Average the distance and SPEED *************
            If previous_Lat = 0 And previous_Lon = 0 And current_Lon <> 0 And current_Lat <> 0 Then
                current_2D_acc_speed = D2_speed
                current_3D_acc_speed = D3_speed
                acc_2D = (D2_speed - 0) / 0.1
                acc_3D = (D3_speed - 0) / 0.1
            End If
            If previous_Lat = 0 And previous_Lon = 0 And current_Lon = 0 And current_Lat = 0 Then
                acc_2D = 0
                acc_3D = 0
            End If
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon = 0 And current_Lat = 0 Then
                current_2D_acc_speed = 0
                current_3D_acc_speed = 0
                acc_2D = (0 - D2_speed) / 0.1
                acc_3D = (0 - D3_speed) / 0.1
            End If
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon <> 0 And current_Lat <> 0 Then
                previous_2D_acc_speed = current_2D_acc_speed
                previous_3D_acc_speed = current_3D_acc_speed
                current_2D_acc_speed = D2_speed
                current_3D_acc_speed = D3_speed
                acc_2D = (current_2D_acc_speed - previous_2D_acc_speed) / 0.1
                acc_3D = (current_3D_acc_speed - previous_3D_acc_speed) / 0.1
            End If


            ' A zero coordinate adds neither a track point nor a Placemark.
            If longitude = 0 Or latitude = 0 Then
                kml_check = 0
            Else
                kml_check = 1
                line = "          " + longitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + latitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + altitude.ToString("0.00", CultureInfo.InvariantCulture)
                ' ReDim Preserve copies the array into one more slot each time; the new Placemark
                ' goes in the last slot.
                ReDim Preserve points_string(UBound(points_string) + 1)
                ' TimeStamp joins a constant date to the sentence time with Z for UTC. Height is
                ' the absolute altitude, and the Point repeats the coordinates with absolute
                ' altitude and extrude.
                points_string(UBound(points_string)) = "      <Placemark>" + vbNewLine + "           <name></name>" + vbNewLine + "           <TimeStamp>" + vbNewLine + "               <when>2018-01-01T" + temp_date.ToString("HH:mm:ss.fff") + "Z</when>" + vbNewLine + "           </TimeStamp>" + vbNewLine + "           <styleUrl>#Balloon_Style</styleUrl>" + vbNewLine + "           <ExtendedData>" + vbNewLine + "                <Data name=""UTC"">" + vbNewLine + "                    <value>" + temp_date.ToString("HH:mm:ss.fff") + "</value>" + vbNewLine + "                </Data>" + vbNewLine + "                <Data name=""Height"">" + vbNewLine + "                    <value>" + altitude.ToString("0.00", CultureInfo.InvariantCulture) + " m</value>" + vbNewLine + "                </Data>" + vbNewLine + "                <Data name=""2D_Speed"">" + vbNewLine + "                    <value>" + D2_speed.ToString("0.00", CultureInfo.InvariantCulture) + " m/sec</value>" + vbNewLine + "                </Data>" + vbNewLine + "                <Data name=""3D Speed"">" + vbNewLine + "                    <value>" + D3_speed.ToString("0.00", CultureInfo.InvariantCulture) + " m/sec</value>" + vbNewLine + "                </Data>" + vbNewLine + "                <Data name=""2D_ACC"">" + vbNewLine + "                    <value>" + acc_2D.ToString("0.00", CultureInfo.InvariantCulture) + " m/sec²</value>" + vbNewLine + "                </Data>" + vbNewLine + "                <Data name=""3D ACC"">" + vbNewLine + "                    <value>" + acc_3D.ToString("0.00", CultureInfo.InvariantCulture) + " m/sec²</value>" + vbNewLine + "                </Data>" + vbNewLine + "           </ExtendedData>" + vbNewLine + "           <Point>" + vbNewLine + "              <coordinates>" + longitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + latitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + altitude.ToString("0.00", CultureInfo.InvariantCulture) + "</coordinates>" + vbNewLine + "              <altitudeMode>absolute</altitudeMode>" + vbNewLine + "              <extrude>1</extrude>" + vbNewLine + "           </Point>" + vbNewLine + "      </Placemark>"
            End If
        End If
    End Sub 'Parses NMEA data from the logger
    ''' <summary>
    ''' Opens an intermediate MERGED_2D_n.KML with the ground-clamped gx header.
    ''' </summary>
    Public Sub CreateOutPutFile_KMZ_2D()
        Try
            For i = 0 To 9999
                mergedkml = "MERGED_2D_" + i.ToString() + ".KML"
                If (File.Exists(Directory.GetCurrentDirectory() & "\LOGS\" & mergedkml)) Then
                Else
                    Exit For
                End If
            Next
            FileName = Directory.GetCurrentDirectory() & "\LOGS\" & mergedkml
            sw = File.CreateText(FileName)
            WriteStartKMZ_2D()
            TextBox_Data.AppendText("Create Output File ... OK")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 1
        Catch e As Exception
            TextBox_Data.AppendText("Create Output File ... ERROR")
            TextBox_Data.AppendText(vbNewLine)
            TextBox_Data.AppendText("Stop")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 0
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as MergeToKmzFile, with the 2D parser, header and names.
    ''' </summary>
    Public Sub MergeToKmzFile_2D()
        buffer_counter = 0
        previous2_Lon = 0
        previous2_Lat = 0
        previous2_Alt = 0
        previous2_Geo = 0

        previous1_Lon = 0
        previous1_Lat = 0
        previous1_Alt = 0
        previous1_Geo = 0

        previous0_Lon = 0
        previous0_Lat = 0
        previous0_Alt = 0
        previous0_Geo = 0

        lat_buffer_counter0 = 0
        lat_buffer_counter1 = 0
        lat_buffer_counter2 = 0

        lon_buffer_counter0 = 0
        lon_buffer_counter1 = 0
        lon_buffer_counter2 = 0

        previous0_D2_distance = 0
        previous0_D2_speed = 0

        previous0_D3_distance = 0
        previous0_D3_speed = 0

        previous1_D2_distance = 0
        previous1_D2_speed = 0

        previous1_D3_distance = 0
        previous1_D3_speed = 0

        previous_2D_acc_speed = 0
        current_2D_acc_speed = 0

        previous_3D_acc_speed = 0
        current_3D_acc_speed = 0
        ReDim points_string(0)
        ' ParseGPSKmz_2D uses 0 to seed the distance pair.
        measurment_number = 0
        For i = StartFileNumber To EndFileNumber
            Dim sr As StreamReader = Nothing
            Try
                TempFileName = "GDL_" + i.ToString("D4") + ".LOG"
                sr = New StreamReader(StartFilePath & "\" & TempFileName)
                linecount = System.IO.File.ReadAllLines(StartFilePath & "\" & TempFileName).Length 'Check how many line has the file
                If (linecount = 0) Then
                    ' An empty file ends the loop; the collected points are still packed.
                    Exit For
                End If
                For j = 0 To linecount - 1
                    line = sr.ReadLine().Trim()
                    If (line.Trim() <> "") And (line.Trim() <> vbNewLine) Then
                        ParseGPSKmz_2D()
                        measurment_number = measurment_number + 1
                        If kml_check = 1 Then sw.WriteLine(line)
                    End If
                Next
                FileCheck = 1
                sr.Close()
                TextBox_Data.AppendText("Append " + TempFileName + " ... OK")
                TextBox_Data.AppendText(vbNewLine)
            Catch e As Exception
                If sr IsNot Nothing Then sr.Close()
                sw.Close()
                TextBox_Data.AppendText("Append " + TempFileName + " ... ERROR")
                TextBox_Data.AppendText(vbNewLine)
                TextBox_Data.AppendText("Stop")
                TextBox_Data.AppendText(vbNewLine)
                FileCheck = 0
                Exit Sub
            End Try
        Next
        ' Closes the track Placemark only.
        temp_string = "        </coordinates>" + vbNewLine + "      </LineString>" + vbNewLine + "    </Placemark>"
        sw.WriteLine(temp_string)
        ' The label reads Altitude(Ortho) because ParseGPSKmz_2D stores rel_altitude under Height.
        temp_string = "   <Style id=""Balloon_Style"">" + vbNewLine + "       <IconStyle> <Icon> <href>point.png</href> </Icon></IconStyle>" + vbNewLine + "       <BalloonStyle>" + vbNewLine + "           <text>" + vbNewLine + "               <![CDATA[" + vbNewLine + "                   UTC: $[UTC]" + vbNewLine + "                   Altitude(Ortho): $[Height]" + vbNewLine + "                   2D Speed: $[2D_Speed]" + vbNewLine + "                   3D Speed: $[3D Speed]" + vbNewLine + "                   2D Acceleration: $[2D_ACC]" + vbNewLine + "                   3D Acceleration: $[3D ACC]" + vbNewLine + "               ]]>" + vbNewLine + "           </text>" + vbNewLine + "       </BalloonStyle>" + vbNewLine + "   </Style>"
        sw.WriteLine(temp_string)
        ' Slot 0 is written as a blank line.
        For k = 0 To UBound(points_string)
            sw.WriteLine(points_string(k))
        Next
        WriteEndKMZ_2D()
        ' Flushed and closed before packing.
        sw.Close() 'close the old kml file
        For i = 0 To 9999 'Find a new name for the KMZ file
            ' The 2D packages take their own MERGED_2D_n.KMZ names.
            KMZFilePath = "MERGED_2D_" + i.ToString() + ".KMZ"
            If (File.Exists(Directory.GetCurrentDirectory() & "\LOGS\" & KMZFilePath)) Then
            Else
                Exit For
            End If
        Next
        mergedkmz = KMZFilePath
        KMZFilePath = Directory.GetCurrentDirectory() & "\LOGS\" & mergedkmz
        'Open a compressed package
        Dim zp As Package
        ' Creates the package on the free name; point.png must exist in the working directory.
        zp = Package.Open(KMZFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        ' Call the AddToArchive function to add the selected file.
        AddToArchive(zp, FileName)
        ' Add the point icon from the program's folder to the archive
        AddToArchive(zp, Directory.GetCurrentDirectory() + "\point.png")
        ' Close the file.
        zp.Close()
        ' Delete the original kml file
        File.Delete(Directory.GetCurrentDirectory() & "\LOGS\" & mergedkml)
    End Sub
    ''' <summary>
    ''' Ground-clamped header with the gx namespace; the track drapes over the terrain.
    ''' </summary>
    Public Sub WriteStartKMZ_2D()
        temp_string = "<?xml version=""1.0"" encoding=""UTF-8""?>" + vbNewLine + "<kml xmlns=""http://www.opengis.net/kml/2.2""" + vbNewLine + "xmlns:gx=""http://www.google.com/kml/ext/2.2"">" + vbNewLine + "  <Document>" + vbNewLine + "    <name>RC HS GPS LOGGER</name>" + vbNewLine + "    <description></description>" + vbNewLine + "    <Style id=""yellowLineGreenPoly"">" + vbNewLine + "      <LineStyle>" + vbNewLine + "        <color>7f00ffff</color>" + vbNewLine + "        <width>4</width>" + vbNewLine + "      </LineStyle>" + vbNewLine + "      <PolyStyle>" + vbNewLine + "        <color>7f00ff00</color>" + vbNewLine + "      </PolyStyle>" + vbNewLine + "    </Style>" + vbNewLine + "    <Placemark>" + vbNewLine + "      <name>2D</name>" + vbNewLine + "      <description></description>" + vbNewLine + "      <styleUrl>#yellowLineGreenPoly</styleUrl>" + vbNewLine + "      <LineString>" + vbNewLine + "        <extrude>1</extrude>" + vbNewLine + "        <tessellate>1</tessellate>" + vbNewLine + "        <altitudeMode>clampToGround</altitudeMode>" + vbNewLine + "        <coordinates>"
        sw.WriteLine(temp_string)
    End Sub
    ''' <summary>
    ''' Closes the elements left open after the point placemarks.
    ''' </summary>
    Public Sub WriteEndKMZ_2D()
        temp_string = "  </Document>" + vbNewLine + "</kml>"
        sw.WriteLine(temp_string)
    End Sub
    ''' <summary>
    ''' Same pipeline as ParseGPSKmz; only the Height value and the Point's altitude mode differ.
    ''' </summary>
    Public Sub ParseGPSKmz_2D()
        line = line.Trim()
        kml_check = 0
        If (Microsoft.VisualBasic.Left(line, 1) = "$") And (Mid(line, 4, 3) = "GGA") Then
            parse_GPS = line.Split(GPS_parse_separator, StringSplitOptions.None)

            '************ Parse Latitude and Longitude *************
            If parse_GPS(2) <> "" Then
                ' Two degree digits, then minutes: 5130.500 gives 51.508333.
                lat_degrees_string = Mid(parse_GPS(2), 1, 2)
                lat_minutes_string = Mid(parse_GPS(2), 3, 9)
                lat1 = Double.Parse(lat_degrees_string)
                lat2 = Double.Parse(lat_minutes_string)
                latitude = lat1 + (lat2 / 60)
                If parse_GPS(3) = "N" Then
                    latitude = latitude
                Else
                    latitude = -latitude
                End If
            Else
                latitude = 0
            End If

            If parse_GPS(4) <> "" Then
                lon_degrees_string = Mid(parse_GPS(4), 1, 3)
                lon_minutes_string = Mid(parse_GPS(4), 4, 10)
                lon1 = Double.Parse(lon_degrees_string)
                lon2 = Double.Parse(lon_minutes_string)
                longitude = lon1 + (lon2 / 60)
                If parse_GPS(5) = "E" Then
                    longitude = longitude
                Else
                    longitude = -longitude
                End If
            Else
                longitude = 0
            End If
            '{Altitude}
            If parse_GPS(9) <> "" Then
                altitude = Double.Parse(parse_GPS(9))
            Else
                altitude = 0
            End If
            '{GeoID}
            If parse_GPS(11) <> "" Then
                GeoID = Double.Parse(parse_GPS(11))
            Else
                GeoID = 0
            End If
            '************ Parse Latitude and Longitude END *************


            '************ Average the Latitude and Longitude *************
            If CheckBox_MA.Checked = True Then
                ' moving average of 3 to reduce noise
                lon_buffer_counter2 = lon_buffer_counter1
                lon_buffer_counter1 = lon_buffer_counter0
                lon_buffer_counter0 = longitude
                lat_buffer_counter2 = lat_buffer_counter1
                lat_buffer_counter1 = lat_buffer_counter0
                lat_buffer_counter0 = latitude
                ' Three empty positions in a row restart the average.
                If lon_buffer_counter2 = 0 And lon_buffer_counter1 = 0 And lon_buffer_counter0 = 0 And lat_buffer_counter2 = 0 And lat_buffer_counter1 = 0 And lat_buffer_counter0 = 0 Then buffer_counter = 0
                If buffer_counter = 0 Then
                    If longitude <> 0 And latitude <> 0 Then
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        buffer_counter = buffer_counter + 1
                    End If
                ElseIf buffer_counter = 1 Then
                    If longitude <> 0 And latitude <> 0 Then
                        previous1_Lon = previous0_Lon
                        previous1_Lat = previous0_Lat
                        previous1_Alt = previous0_Alt
                        previous1_Geo = previous0_Geo
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        longitude = (previous0_Lon + previous1_Lon) / 2
                        latitude = (previous0_Lat + previous1_Lat) / 2
                        altitude = (previous0_Alt + previous1_Alt) / 2
                        GeoID = (previous0_Geo + previous1_Geo) / 2
                        buffer_counter = buffer_counter + 1
                    End If

                Else
                    If longitude <> 0 And latitude <> 0 Then
                        previous2_Lon = previous1_Lon
                        previous2_Lat = previous1_Lat
                        previous2_Alt = previous1_Alt
                        previous2_Geo = previous1_Geo
                        previous1_Lon = previous0_Lon
                        previous1_Lat = previous0_Lat
                        previous1_Alt = previous0_Alt
                        previous1_Geo = previous0_Geo
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        longitude = (previous0_Lon + previous1_Lon + previous2_Lon) / 3
                        latitude = (previous0_Lat + previous1_Lat + previous2_Lat) / 3
                        altitude = (previous0_Alt + previous1_Alt + previous2_Alt) / 3
                        GeoID = (previous0_Geo + previous1_Geo + previous2_Geo) / 3
                        buffer_counter = buffer_counter + 1
                    End If
                End If
            End If
            '************ Average the Latitude and Longitude END *************

            '{Relative Altitude}
            rel_altitude = altitude - GeoID
            '************ 2D and 3D CALCULATIONS *************
            If (measurment_number = 0) Then
                ' First line of the run only seeds current_.
                current_Lon = longitude
                current_Lat = latitude
                current_Alt = altitude
                D2_distance = 0
                D2_speed = 0
                D3_speed = 0
            ElseIf previous_Lat <> 0 And previous_Lon <> 0 And current_Lat <> 0 And current_Lon <> 0 Then
                previous_Lat = current_Lat
                previous_Lon = current_Lon
                previous_Alt = current_Alt
                current_Lon = longitude
                current_Lat = latitude
                current_Alt = altitude
                '2D
                D2_distance = Math.Abs(distance(previous_Lat, previous_Lon, current_Lat, current_Lon, "K"))
                D2_distance = D2_distance * 1000
                D2_speed = D2_distance / 0.1
                '3D
                D3_distance = ((D2_distance ^ 2) + ((current_Alt - previous_Alt) ^ 2)) ^ 0.5
                D3_speed = D3_distance / 0.1

            Else
                previous_Lat = current_Lat
                previous_Lon = current_Lon
                previous_Alt = current_Alt
                current_Lon = longitude
                current_Lat = latitude
                current_Alt = altitude
                D2_distance = 0
                D2_speed = 0
                D3_speed = 0

            End If

            '************ 2D and 3D CALCULATIONS *************
            '************ Average the distance and SPEED*************
            Dim dateFormats As String() = {"HHmmss.fff"}
            ' The time needs exactly three fraction digits, or the merge stops.
            temp_date = DateTime.ParseExact(parse_GPS(1), dateFormats, DateTimeFormatInfo.InvariantInfo, DateTimeStyles.None)
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon <> 0 And current_Lat <> 0 Then
                If CheckBox_MA.Checked = True Then
                    If buffer_counter = 0 Then
                        previous0_D2_distance = D2_distance
                        previous0_D3_distance = D3_distance
                        previous0_D2_speed = D2_speed
                        previous0_D3_speed = D3_speed
                    Else
                        previous1_D2_distance = previous0_D2_distance
                        previous1_D3_distance = previous0_D3_distance
                        previous1_D2_speed = previous0_D2_speed
                        previous1_D3_speed = previous0_D3_speed
                        previous0_D2_distance = D2_distance
                        previous0_D3_distance = D3_distance
                        previous0_D2_speed = D2_speed
                        previous0_D3_speed = D3_speed
                        D2_distance = (previous0_D2_distance + previous1_D2_distance) / 2
                        D3_distance = (previous0_D3_distance + previous1_D3_distance) / 2
                        D2_speed = (previous0_D2_speed + previous1_D2_speed) / 2
                        D3_speed = (previous0_D3_speed + previous1_D3_speed) / 2
                    End If
                End If
            Else
                D2_distance = 0
                D2_speed = 0
                D3_speed = 0
                D3_distance = 0
            End If
            '************ Average the distance and SPEED *************
            If previous_Lat = 0 And previous_Lon = 0 And current_Lon <> 0 And current_Lat <> 0 Then
                current_2D_acc_speed = D2_speed
                current_3D_acc_speed = D3_speed
                acc_2D = (D2_speed - 0) / 0.1
                acc_3D = (D3_speed - 0) / 0.1
            End If
            If previous_Lat = 0 And previous_Lon = 0 And current_Lon = 0 And current_Lat = 0 Then
                acc_2D = 0
                acc_3D = 0
            End If
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon = 0 And current_Lat = 0 Then
                current_2D_acc_speed = 0
                current_3D_acc_speed = 0
                acc_2D = (0 - D2_speed) / 0.1
                acc_3D = (0 - D3_speed) / 0.1
            End If
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon <> 0 And current_Lat <> 0 Then
                previous_2D_acc_speed = current_2D_acc_speed
                previous_3D_acc_speed = current_3D_acc_speed
                current_2D_acc_speed = D2_speed
                current_3D_acc_speed = D3_speed
                acc_2D = (current_2D_acc_speed - previous_2D_acc_speed) / 0.1
                acc_3D = (current_3D_acc_speed - previous_3D_acc_speed) / 0.1
            End If


            ' A zero coordinate adds neither a track point nor a Placemark.
            If longitude = 0 Or latitude = 0 Then
                kml_check = 0
            Else
                kml_check = 1
                line = "          " + longitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + latitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + altitude.ToString("0.00", CultureInfo.InvariantCulture)
                ReDim Preserve points_string(UBound(points_string) + 1)
                ' Height carries rel_altitude, the altitude minus geoid; the Point is clamped to
                ' the ground and not extruded.
                points_string(UBound(points_string)) = "      <Placemark>" + vbNewLine + "           <name></name>" + vbNewLine + "           <TimeStamp>" + vbNewLine + "               <when>2018-01-01T" + temp_date.ToString("HH:mm:ss.fff") + "Z</when>" + vbNewLine + "           </TimeStamp>" + vbNewLine + "           <styleUrl>#Balloon_Style</styleUrl>" + vbNewLine + "           <ExtendedData>" + vbNewLine + "                <Data name=""UTC"">" + vbNewLine + "                    <value>" + temp_date.ToString("HH:mm:ss.fff") + "</value>" + vbNewLine + "                </Data>" + vbNewLine + "                <Data name=""Height"">" + vbNewLine + "                    <value>" + rel_altitude.ToString("0.00", CultureInfo.InvariantCulture) + " m</value>" + vbNewLine + "                </Data>" + vbNewLine + "                <Data name=""2D_Speed"">" + vbNewLine + "                    <value>" + D2_speed.ToString("0.00", CultureInfo.InvariantCulture) + " m/sec</value>" + vbNewLine + "                </Data>" + vbNewLine + "                <Data name=""3D Speed"">" + vbNewLine + "                    <value>" + D3_speed.ToString("0.00", CultureInfo.InvariantCulture) + " m/sec</value>" + vbNewLine + "                </Data>" + vbNewLine + "                <Data name=""2D_ACC"">" + vbNewLine + "                    <value>" + acc_2D.ToString("0.00", CultureInfo.InvariantCulture) + " m/sec²</value>" + vbNewLine + "                </Data>" + vbNewLine + "                <Data name=""3D ACC"">" + vbNewLine + "                    <value>" + acc_3D.ToString("0.00", CultureInfo.InvariantCulture) + " m/sec²</value>" + vbNewLine + "                </Data>" + vbNewLine + "           </ExtendedData>" + vbNewLine + "           <Point>" + vbNewLine + "              <coordinates>" + longitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + latitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + altitude.ToString("0.00", CultureInfo.InvariantCulture) + "</coordinates>" + vbNewLine + "              <altitudeMode>clampToGround</altitudeMode>" + vbNewLine + "           </Point>" + vbNewLine + "      </Placemark>"
            End If
        End If
    End Sub 'Parses NMEA data from the logger
    ''' <summary>
    ''' Finds the first free MERGED_3DR_n.KML and writes the relative-to-ground header.
    ''' </summary>
    Public Sub CreateOutPutFile_KML_R()
        Try
            For i = 0 To 9999
                mergedkml = "MERGED_3DR_" + i.ToString() + ".KML"
                If (File.Exists(Directory.GetCurrentDirectory() & "\LOGS\" & mergedkml)) Then
                Else
                    Exit For
                End If
            Next
            FileName = Directory.GetCurrentDirectory() & "\LOGS\" & mergedkml
            sw = File.CreateText(FileName)
            WriteStartKML_R()
            TextBox_Data.AppendText("Create Output File ... OK")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 1
        Catch e As Exception
            TextBox_Data.AppendText("Create Output File ... ERROR")
            TextBox_Data.AppendText(vbNewLine)
            TextBox_Data.AppendText("Stop")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 0
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Same reset and file walk as MergeToKmlFile, with ParseGPSKml_R as the parser.
    ''' </summary>
    Public Sub MergeToKmlFile_R()
        buffer_counter = 0
        previous2_Lon = 0
        previous2_Lat = 0
        previous2_Alt = 0
        previous2_Geo = 0

        previous1_Lon = 0
        previous1_Lat = 0
        previous1_Alt = 0
        previous1_Geo = 0

        previous0_Lon = 0
        previous0_Lat = 0
        previous0_Alt = 0
        previous0_Geo = 0

        lat_buffer_counter0 = 0
        lat_buffer_counter1 = 0
        lat_buffer_counter2 = 0

        lon_buffer_counter0 = 0
        lon_buffer_counter1 = 0
        lon_buffer_counter2 = 0

        previous0_D2_distance = 0
        previous0_D2_speed = 0

        previous0_D3_distance = 0
        previous0_D3_speed = 0

        previous1_D2_distance = 0
        previous1_D2_speed = 0

        previous1_D3_distance = 0
        previous1_D3_speed = 0

        previous_2D_acc_speed = 0
        current_2D_acc_speed = 0

        previous_3D_acc_speed = 0
        current_3D_acc_speed = 0
        For i = StartFileNumber To EndFileNumber
            Dim sr As StreamReader = Nothing
            Try
                TempFileName = "GDL_" + i.ToString("D4") + ".LOG"
                sr = New StreamReader(StartFilePath & "\" & TempFileName)
                linecount = System.IO.File.ReadAllLines(StartFilePath & "\" & TempFileName).Length 'Check how many line has the file
                If (linecount = 0) Then
                    ' An empty file ends the loop; the closing tags are still written.
                    Exit For
                End If
                For j = 0 To linecount - 1
                    line = sr.ReadLine().Trim()
                    If (line.Trim() <> "") And (line.Trim() <> vbNewLine) Then
                        ParseGPSKml_R()
                        If kml_check = 1 Then sw.WriteLine(line)
                    End If
                Next
                FileCheck = 1
                sr.Close()
                TextBox_Data.AppendText("Append " + TempFileName + " ... OK")
                TextBox_Data.AppendText(vbNewLine)
            Catch e As Exception
                If sr IsNot Nothing Then sr.Close()
                sw.Close()
                TextBox_Data.AppendText("Append " + TempFileName + " ... ERROR")
                TextBox_Data.AppendText(vbNewLine)
                TextBox_Data.AppendText("Stop")
                TextBox_Data.AppendText(vbNewLine)
                FileCheck = 0
                Exit Sub
            End Try
        Next
        ' Closes the elements WriteStartKML_R opened.
        temp_string = "        </coordinates>" + vbNewLine + "      </LineString>" + vbNewLine + "    </Placemark>" + vbNewLine + "  </Document>" + vbNewLine + "</kml>"
        sw.WriteLine(temp_string)
        sw.Close()
    End Sub
    ''' <summary>
    ''' relativeToGround makes each altitude a height above the terrain under the point, so the
    ''' offset altitudes are drawn as heights above ground.
    ''' </summary>
    Public Sub WriteStartKML_R()
        temp_string = "<?xml version=""1.0"" encoding=""UTF-8""?>" + vbNewLine + "<kml xmlns=""http://www.opengis.net/kml/2.2"">" + vbNewLine + "  <Document>" + vbNewLine + "    <name>RC HS GPS LOGGER</name>" + vbNewLine + "    <description></description>" + vbNewLine + "    <Style id=""yellowLineGreenPoly"">" + vbNewLine + "      <LineStyle>" + vbNewLine + "        <color>7f00ffff</color>" + vbNewLine + "        <width>4</width>" + vbNewLine + "      </LineStyle>" + vbNewLine + "      <PolyStyle>" + vbNewLine + "        <color>7f00ff00</color>" + vbNewLine + "      </PolyStyle>" + vbNewLine + "    </Style>" + vbNewLine + "    <Placemark>" + vbNewLine + "      <name>3D RELATIVE</name>" + vbNewLine + "      <description></description>" + vbNewLine + "      <styleUrl>#yellowLineGreenPoly</styleUrl>" + vbNewLine + "      <LineString>" + vbNewLine + "        <extrude>1</extrude>" + vbNewLine + "        <tessellate>1</tessellate>" + vbNewLine + "        <altitudeMode>relativeToGround</altitudeMode>" + vbNewLine + "        <coordinates>"
        sw.WriteLine(temp_string)
    End Sub
    ''' <summary>
    ''' Like ParseGPSKml, but the basic altitude is subtracted before averaging, so the track holds
    ''' offset altitudes.
    ''' </summary>
    Public Sub ParseGPSKml_R()
        line = line.Trim()
        kml_check = 0
        If (Microsoft.VisualBasic.Left(line, 1) = "$") And (Mid(line, 4, 3) = "GGA") Then
            parse_GPS = line.Split(GPS_parse_separator, StringSplitOptions.None)

            '************ Parse Latitude and Longitude *************
            If parse_GPS(2) <> "" Then
                lat_degrees_string = Mid(parse_GPS(2), 1, 2)
                lat_minutes_string = Mid(parse_GPS(2), 3, 9)
                lat1 = Double.Parse(lat_degrees_string)
                lat2 = Double.Parse(lat_minutes_string)
                latitude = lat1 + (lat2 / 60)
                If parse_GPS(3) = "N" Then
                    latitude = latitude
                Else
                    latitude = -latitude
                End If
            Else
                latitude = 0
            End If

            If parse_GPS(4) <> "" Then
                lon_degrees_string = Mid(parse_GPS(4), 1, 3)
                lon_minutes_string = Mid(parse_GPS(4), 4, 10)
                lon1 = Double.Parse(lon_degrees_string)
                lon2 = Double.Parse(lon_minutes_string)
                longitude = lon1 + (lon2 / 60)
                If parse_GPS(5) = "E" Then
                    longitude = longitude
                Else
                    longitude = -longitude
                End If
            Else
                longitude = 0
            End If
            '{Altitude}
            If TextBox_BasicAltitude.Text <> "" Then
                ' An empty box means no offset.
                basic_altitude = Double.Parse(TextBox_BasicAltitude.Text, NumberStyles.Any)
            Else
                basic_altitude = 0
            End If
            If parse_GPS(9) <> "" Then
                ' Example: GGA altitude 545.4 with basic altitude 500 gives 45.4 m.
                altitude = Double.Parse(parse_GPS(9)) - basic_altitude
            Else
                ' A blank altitude becomes 0 directly, without the offset.
                altitude = 0
            End If
            '************ Parse Latitude and Longitude END *************


            '************ Average the Latitude and Longitude *************
            If CheckBox_MA.Checked = True Then
                ' moving average of 3 to reduce noise
                lon_buffer_counter2 = lon_buffer_counter1
                lon_buffer_counter1 = lon_buffer_counter0
                lon_buffer_counter0 = longitude
                lat_buffer_counter2 = lat_buffer_counter1
                lat_buffer_counter1 = lat_buffer_counter0
                lat_buffer_counter0 = latitude
                ' Three empty positions in a row restart the average.
                If lon_buffer_counter2 = 0 And lon_buffer_counter1 = 0 And lon_buffer_counter0 = 0 And lat_buffer_counter2 = 0 And lat_buffer_counter1 = 0 And lat_buffer_counter0 = 0 Then buffer_counter = 0
                If buffer_counter = 0 Then
                    If longitude <> 0 And latitude <> 0 Then
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        buffer_counter = buffer_counter + 1
                    End If
                ElseIf buffer_counter = 1 Then
                    If longitude <> 0 And latitude <> 0 Then
                        previous1_Lon = previous0_Lon
                        previous1_Lat = previous0_Lat
                        previous1_Alt = previous0_Alt
                        previous1_Geo = previous0_Geo
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        longitude = (previous0_Lon + previous1_Lon) / 2
                        latitude = (previous0_Lat + previous1_Lat) / 2
                        altitude = (previous0_Alt + previous1_Alt) / 2
                        GeoID = (previous0_Geo + previous1_Geo) / 2
                        buffer_counter = buffer_counter + 1
                    End If

                Else
                    If longitude <> 0 And latitude <> 0 Then
                        previous2_Lon = previous1_Lon
                        previous2_Lat = previous1_Lat
                        previous2_Alt = previous1_Alt
                        previous2_Geo = previous1_Geo
                        previous1_Lon = previous0_Lon
                        previous1_Lat = previous0_Lat
                        previous1_Alt = previous0_Alt
                        previous1_Geo = previous0_Geo
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        longitude = (previous0_Lon + previous1_Lon + previous2_Lon) / 3
                        latitude = (previous0_Lat + previous1_Lat + previous2_Lat) / 3
                        altitude = (previous0_Alt + previous1_Alt + previous2_Alt) / 3
                        GeoID = (previous0_Geo + previous1_Geo + previous2_Geo) / 3
                        buffer_counter = buffer_counter + 1
                    End If
                End If
            End If
            '************ Average the Latitude and Longitude END *************
            If CheckBox_MA.Checked = True Then
                If buffer_counter = 0 Then
                    previous0_D2_distance = D2_distance
                    previous0_D3_distance = D3_distance
                    previous0_D2_speed = D2_speed
                    previous0_D3_speed = D3_speed
                Else
                    previous1_D2_distance = previous0_D2_distance
                    previous1_D3_distance = previous0_D3_distance
                    previous1_D2_speed = previous0_D2_speed
                    previous1_D3_speed = previous0_D3_speed
                    previous0_D2_distance = D2_distance
                    previous0_D3_distance = D3_distance
                    previous0_D2_speed = D2_speed
                    previous0_D3_speed = D3_speed
                    D2_distance = (previous0_D2_distance + previous1_D2_distance) / 2
                    D3_distance = (previous0_D3_distance + previous1_D3_distance) / 2
                    D2_speed = (previous0_D2_speed + previous1_D2_speed) / 2
                    D3_speed = (previous0_D3_speed + previous1_D3_speed) / 2
                End If
            End If
            '************ Average the distance and SPEED END*************

            If previous_Lat = 0 And previous_Lon = 0 And current_Lon <> 0 And current_Lat <> 0 Then
                current_2D_acc_speed = D2_speed
                current_3D_acc_speed = D3_speed
                acc_2D = (D2_speed - 0) / 0.1
                acc_3D = (D3_speed - 0) / 0.1
            End If
            If previous_Lat = 0 And previous_Lon = 0 And current_Lon = 0 And current_Lat = 0 Then
                acc_2D = 0
                acc_3D = 0
            End If
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon = 0 And current_Lat = 0 Then
                current_2D_acc_speed = 0
                current_3D_acc_speed = 0
                acc_2D = (0 - D2_speed) / 0.1
                acc_3D = (0 - D3_speed) / 0.1
            End If
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon <> 0 And current_Lat <> 0 Then
                previous_2D_acc_speed = current_2D_acc_speed
                previous_3D_acc_speed = current_3D_acc_speed
                current_2D_acc_speed = D2_speed
                current_3D_acc_speed = D3_speed
                acc_2D = (current_2D_acc_speed - previous_2D_acc_speed) / 0.1
                acc_3D = (current_3D_acc_speed - previous_3D_acc_speed) / 0.1
            End If

            ' A zero coordinate drops the position from the track.
            If longitude = 0 Or latitude = 0 Then
                kml_check = 0
            Else
                kml_check = 1
                line = "          " + longitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + latitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + altitude.ToString("0.00", CultureInfo.InvariantCulture)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens an intermediate MERGED_3DR_n.KML with the relative gx header.
    ''' </summary>
    Public Sub CreateOutPutFile_KMZ_R()
        Try
            For i = 0 To 9999
                mergedkml = "MERGED_3DR_" + i.ToString() + ".KML"
                If (File.Exists(Directory.GetCurrentDirectory() & "\LOGS\" & mergedkml)) Then
                Else
                    Exit For
                End If
            Next
            FileName = Directory.GetCurrentDirectory() & "\LOGS\" & mergedkml
            sw = File.CreateText(FileName)
            WriteStartKMZ_R()
            TextBox_Data.AppendText("Create Output File ... OK")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 1
        Catch e As Exception
            TextBox_Data.AppendText("Create Output File ... ERROR")
            TextBox_Data.AppendText(vbNewLine)
            TextBox_Data.AppendText("Stop")
            TextBox_Data.AppendText(vbNewLine)
            FileCheck = 0
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as MergeToKmzFile, with the relative parser, header and names.
    ''' </summary>
    Public Sub MergeToKmzFile_R()
        buffer_counter = 0
        previous2_Lon = 0
        previous2_Lat = 0
        previous2_Alt = 0
        previous2_Geo = 0

        previous1_Lon = 0
        previous1_Lat = 0
        previous1_Alt = 0
        previous1_Geo = 0

        previous0_Lon = 0
        previous0_Lat = 0
        previous0_Alt = 0
        previous0_Geo = 0

        lat_buffer_counter0 = 0
        lat_buffer_counter1 = 0
        lat_buffer_counter2 = 0

        lon_buffer_counter0 = 0
        lon_buffer_counter1 = 0
        lon_buffer_counter2 = 0

        previous0_D2_distance = 0
        previous0_D2_speed = 0

        previous0_D3_distance = 0
        previous0_D3_speed = 0

        previous1_D2_distance = 0
        previous1_D2_speed = 0

        previous1_D3_distance = 0
        previous1_D3_speed = 0

        previous_2D_acc_speed = 0
        current_2D_acc_speed = 0

        previous_3D_acc_speed = 0
        current_3D_acc_speed = 0
        ReDim points_string(0)
        ' ParseGPSKmz_R uses 0 to seed the distance pair.
        measurment_number = 0
        For i = StartFileNumber To EndFileNumber
            Dim sr As StreamReader = Nothing
            Try
                TempFileName = "GDL_" + i.ToString("D4") + ".LOG"
                sr = New StreamReader(StartFilePath & "\" & TempFileName)
                linecount = System.IO.File.ReadAllLines(StartFilePath & "\" & TempFileName).Length 'Check how many line has the file
                If (linecount = 0) Then
                    Exit For
                End If
                For j = 0 To linecount - 1
                    line = sr.ReadLine().Trim()
                    If (line.Trim() <> "") And (line.Trim() <> vbNewLine) Then
                        ParseGPSKmz_R()
                        measurment_number = measurment_number + 1
                        If kml_check = 1 Then sw.WriteLine(line)
                    End If
                Next
                FileCheck = 1
                sr.Close()
                TextBox_Data.AppendText("Append " + TempFileName + " ... OK")
                TextBox_Data.AppendText(vbNewLine)
            Catch e As Exception
                If sr IsNot Nothing Then sr.Close()
                sw.Close()
                TextBox_Data.AppendText("Append " + TempFileName + " ... ERROR")
                TextBox_Data.AppendText(vbNewLine)
                TextBox_Data.AppendText("Stop")
                TextBox_Data.AppendText(vbNewLine)
                FileCheck = 0
                Exit Sub
            End Try
        Next
        temp_string = "        </coordinates>" + vbNewLine + "      </LineString>" + vbNewLine + "    </Placemark>"
        sw.WriteLine(temp_string)
        ' Height shows the offset altitude, hence the Altitude(Rel) label.
        temp_string = "   <Style id=""Balloon_Style"">" + vbNewLine + "       <IconStyle> <Icon> <href>point.png</href> </Icon></IconStyle>" + vbNewLine + "       <BalloonStyle>" + vbNewLine + "           <text>" + vbNewLine + "               <![CDATA[" + vbNewLine + "                   UTC: $[UTC]" + vbNewLine + "                   Altitude(Rel): $[Height]" + vbNewLine + "                   2D Speed: $[2D_Speed]" + vbNewLine + "                   3D Speed: $[3D Speed]" + vbNewLine + "                   2D Acceleration: $[2D_ACC]" + vbNewLine + "                   3D Acceleration: $[3D ACC]" + vbNewLine + "               ]]>" + vbNewLine + "           </text>" + vbNewLine + "       </BalloonStyle>" + vbNewLine + "   </Style>"
        sw.WriteLine(temp_string)
        For k = 0 To UBound(points_string)
            sw.WriteLine(points_string(k))
        Next
        WriteEndKMZ_R()
        sw.Close() 'close the old kml file
        For i = 0 To 9999 'Find a new name for the KMZ file
            ' The relative packages take their own MERGED_3DR_n.KMZ names.
            KMZFilePath = "MERGED_3DR_" + i.ToString() + ".KMZ"
            If (File.Exists(Directory.GetCurrentDirectory() & "\LOGS\" & KMZFilePath)) Then
            Else
                Exit For
            End If
        Next
        mergedkmz = KMZFilePath
        KMZFilePath = Directory.GetCurrentDirectory() & "\LOGS\" & mergedkmz
        'Open a compressed package
        Dim zp As Package
        ' Creates the package on the free name; point.png must exist in the working directory.
        zp = Package.Open(KMZFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        ' Call the AddToArchive function to add the selected file.
        AddToArchive(zp, FileName)
        ' Add the point icon from the program's folder to the archive
        AddToArchive(zp, Directory.GetCurrentDirectory() + "\point.png")
        ' Close the file.
        zp.Close()
        ' Delete the original kml file
        File.Delete(Directory.GetCurrentDirectory() & "\LOGS\" & mergedkml)

    End Sub 'Merge all the files from start to finish
    ''' <summary>
    ''' Relative-to-ground header with the gx namespace.
    ''' </summary>
    Public Sub WriteStartKMZ_R()
        temp_string = "<?xml version=""1.0"" encoding=""UTF-8""?>" + vbNewLine + "<kml xmlns=""http://www.opengis.net/kml/2.2""" + vbNewLine + "xmlns:gx=""http://www.google.com/kml/ext/2.2"">" + vbNewLine + "  <Document>" + vbNewLine + "    <name>RC HS GPS LOGGER</name>" + vbNewLine + "    <description></description>" + vbNewLine + "    <Style id=""yellowLineGreenPoly"">" + vbNewLine + "      <LineStyle>" + vbNewLine + "        <color>7f00ffff</color>" + vbNewLine + "        <width>4</width>" + vbNewLine + "      </LineStyle>" + vbNewLine + "      <PolyStyle>" + vbNewLine + "        <color>7f00ff00</color>" + vbNewLine + "      </PolyStyle>" + vbNewLine + "    </Style>" + vbNewLine + "    <Placemark>" + vbNewLine + "      <name>3D RELATIVE</name>" + vbNewLine + "      <description></description>" + vbNewLine + "      <styleUrl>#yellowLineGreenPoly</styleUrl>" + vbNewLine + "      <LineString>" + vbNewLine + "        <extrude>1</extrude>" + vbNewLine + "        <tessellate>1</tessellate>" + vbNewLine + "        <altitudeMode>relativeToGround</altitudeMode>" + vbNewLine + "        <coordinates>"
        sw.WriteLine(temp_string)
    End Sub
    ''' <summary>
    ''' Closes Document and kml after the point placemarks.
    ''' </summary>
    Public Sub WriteEndKMZ_R()
        temp_string = "  </Document>" + vbNewLine + "</kml>"
        sw.WriteLine(temp_string)
    End Sub
    ''' <summary>
    ''' ParseGPSKmz with the basic-altitude offset. The offset altitude feeds the 3D distance, where
    ''' it cancels out in the height difference, as well as the coordinates and the Height value.
    ''' </summary>
    Public Sub ParseGPSKmz_R()
        line = line.Trim()
        kml_check = 0
        If (Microsoft.VisualBasic.Left(line, 1) = "$") And (Mid(line, 4, 3) = "GGA") Then
            parse_GPS = line.Split(GPS_parse_separator, StringSplitOptions.None)

            '************ Parse Latitude and Longitude *************
            If parse_GPS(2) <> "" Then
                lat_degrees_string = Mid(parse_GPS(2), 1, 2)
                lat_minutes_string = Mid(parse_GPS(2), 3, 9)
                lat1 = Double.Parse(lat_degrees_string)
                lat2 = Double.Parse(lat_minutes_string)
                latitude = lat1 + (lat2 / 60)
                If parse_GPS(3) = "N" Then
                    latitude = latitude
                Else
                    latitude = -latitude
                End If
            Else
                latitude = 0
            End If

            If parse_GPS(4) <> "" Then
                lon_degrees_string = Mid(parse_GPS(4), 1, 3)
                lon_minutes_string = Mid(parse_GPS(4), 4, 10)
                lon1 = Double.Parse(lon_degrees_string)
                lon2 = Double.Parse(lon_minutes_string)
                longitude = lon1 + (lon2 / 60)
                If parse_GPS(5) = "E" Then
                    longitude = longitude
                Else
                    longitude = -longitude
                End If
            Else
                longitude = 0
            End If
            '{Altitude}
            If TextBox_BasicAltitude.Text <> "" Then
                ' Read at every sentence; empty means no offset.
                basic_altitude = Double.Parse(TextBox_BasicAltitude.Text, NumberStyles.Any)
            Else
                basic_altitude = 0
            End If
            If parse_GPS(9) <> "" Then
                ' The offset is applied before averaging and before the 3D distance.
                altitude = Double.Parse(parse_GPS(9)) - basic_altitude
            Else
                altitude = 0
            End If
            '{GeoID}
            If parse_GPS(11) <> "" Then
                GeoID = Double.Parse(parse_GPS(11))
            Else
                GeoID = 0
            End If
            '************ Parse Latitude and Longitude END *************


            '************ Average the Latitude and Longitude *************
            If CheckBox_MA.Checked = True Then
                ' moving average of 3 to reduce noise
                lon_buffer_counter2 = lon_buffer_counter1
                lon_buffer_counter1 = lon_buffer_counter0
                lon_buffer_counter0 = longitude
                lat_buffer_counter2 = lat_buffer_counter1
                lat_buffer_counter1 = lat_buffer_counter0
                lat_buffer_counter0 = latitude
                If lon_buffer_counter2 = 0 And lon_buffer_counter1 = 0 And lon_buffer_counter0 = 0 And lat_buffer_counter2 = 0 And lat_buffer_counter1 = 0 And lat_buffer_counter0 = 0 Then buffer_counter = 0
                If buffer_counter = 0 Then
                    If longitude <> 0 And latitude <> 0 Then
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        buffer_counter = buffer_counter + 1
                    End If
                ElseIf buffer_counter = 1 Then
                    If longitude <> 0 And latitude <> 0 Then
                        previous1_Lon = previous0_Lon
                        previous1_Lat = previous0_Lat
                        previous1_Alt = previous0_Alt
                        previous1_Geo = previous0_Geo
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        longitude = (previous0_Lon + previous1_Lon) / 2
                        latitude = (previous0_Lat + previous1_Lat) / 2
                        altitude = (previous0_Alt + previous1_Alt) / 2
                        GeoID = (previous0_Geo + previous1_Geo) / 2
                        buffer_counter = buffer_counter + 1
                    End If

                Else
                    If longitude <> 0 And latitude <> 0 Then
                        previous2_Lon = previous1_Lon
                        previous2_Lat = previous1_Lat
                        previous2_Alt = previous1_Alt
                        previous2_Geo = previous1_Geo
                        previous1_Lon = previous0_Lon
                        previous1_Lat = previous0_Lat
                        previous1_Alt = previous0_Alt
                        previous1_Geo = previous0_Geo
                        previous0_Lon = longitude
                        previous0_Lat = latitude
                        previous0_Alt = altitude
                        previous0_Geo = GeoID
                        longitude = (previous0_Lon + previous1_Lon + previous2_Lon) / 3
                        latitude = (previous0_Lat + previous1_Lat + previous2_Lat) / 3
                        altitude = (previous0_Alt + previous1_Alt + previous2_Alt) / 3
                        GeoID = (previous0_Geo + previous1_Geo + previous2_Geo) / 3
                        buffer_counter = buffer_counter + 1
                    End If
                End If
            End If
            '************ Average the Latitude and Longitude END *************

            '{Relative Altitude}
            rel_altitude = altitude - GeoID
            '************ 2D and 3D CALCULATIONS *************
            If (measurment_number = 0) Then
                ' First line of the run only seeds current_.
                current_Lon = longitude
                current_Lat = latitude
                current_Alt = altitude
                D2_distance = 0
                D2_speed = 0
                D3_speed = 0
            ElseIf previous_Lat <> 0 And previous_Lon <> 0 And current_Lat <> 0 And current_Lon <> 0 Then
                previous_Lat = current_Lat
                previous_Lon = current_Lon
                previous_Alt = current_Alt
                current_Lon = longitude
                current_Lat = latitude
                current_Alt = altitude
                '2D
                D2_distance = Math.Abs(distance(previous_Lat, previous_Lon, current_Lat, current_Lon, "K"))
                D2_distance = D2_distance * 1000
                D2_speed = D2_distance / 0.1
                '3D
                D3_distance = ((D2_distance ^ 2) + ((current_Alt - previous_Alt) ^ 2)) ^ 0.5
                D3_speed = D3_distance / 0.1

            Else
                previous_Lat = current_Lat
                previous_Lon = current_Lon
                previous_Alt = current_Alt
                current_Lon = longitude
                current_Lat = latitude
                current_Alt = altitude
                D2_distance = 0
                D2_speed = 0
                D3_speed = 0

            End If

            '************ 2D and 3D CALCULATIONS *************
            '************ Average the distance and SPEED*************
            Dim dateFormats As String() = {"HHmmss.fff"}
            ' The time needs exactly three fraction digits, or the merge stops.
            temp_date = DateTime.ParseExact(parse_GPS(1), dateFormats, DateTimeFormatInfo.InvariantInfo, DateTimeStyles.None)
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon <> 0 And current_Lat <> 0 Then
                If CheckBox_MA.Checked = True Then
                    If buffer_counter = 0 Then
                        previous0_D2_distance = D2_distance
                        previous0_D3_distance = D3_distance
                        previous0_D2_speed = D2_speed
                        previous0_D3_speed = D3_speed
                    Else
                        previous1_D2_distance = previous0_D2_distance
                        previous1_D3_distance = previous0_D3_distance
                        previous1_D2_speed = previous0_D2_speed
                        previous1_D3_speed = previous0_D3_speed
                        previous0_D2_distance = D2_distance
                        previous0_D3_distance = D3_distance
                        previous0_D2_speed = D2_speed
                        previous0_D3_speed = D3_speed
                        D2_distance = (previous0_D2_distance + previous1_D2_distance) / 2
                        D3_distance = (previous0_D3_distance + previous1_D3_distance) / 2
                        D2_speed = (previous0_D2_speed + previous1_D2_speed) / 2
                        D3_speed = (previous0_D3_speed + previous1_D3_speed) / 2
                    End If
                End If
            Else
                D2_distance = 0
                D2_speed = 0
                D3_speed = 0
                D3_distance = 0
            End If
            '************ Average the distance and SPEED *************
            If previous_Lat = 0 And previous_Lon = 0 And current_Lon <> 0 And current_Lat <> 0 Then
                current_2D_acc_speed = D2_speed
                current_3D_acc_speed = D3_speed
                acc_2D = (D2_speed - 0) / 0.1
                acc_3D = (D3_speed - 0) / 0.1
            End If
            If previous_Lat = 0 And previous_Lon = 0 And current_Lon = 0 And current_Lat = 0 Then
                acc_2D = 0
                acc_3D = 0
            End If
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon = 0 And current_Lat = 0 Then
                current_2D_acc_speed = 0
                current_3D_acc_speed = 0
                acc_2D = (0 - D2_speed) / 0.1
                acc_3D = (0 - D3_speed) / 0.1
            End If
            If previous_Lat <> 0 And previous_Lon <> 0 And current_Lon <> 0 And current_Lat <> 0 Then
                previous_2D_acc_speed = current_2D_acc_speed
                previous_3D_acc_speed = current_3D_acc_speed
                current_2D_acc_speed = D2_speed
                current_3D_acc_speed = D3_speed
                acc_2D = (current_2D_acc_speed - previous_2D_acc_speed) / 0.1
                acc_3D = (current_3D_acc_speed - previous_3D_acc_speed) / 0.1
            End If


            ' A zero coordinate adds neither a track point nor a Placemark.
            If longitude = 0 Or latitude = 0 Then
                kml_check = 0
            Else
                kml_check = 1
                line = "          " + longitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + latitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + altitude.ToString("0.00", CultureInfo.InvariantCulture)
                ReDim Preserve points_string(UBound(points_string) + 1)
                ' Height is the offset altitude; the Point is drawn relative to the ground with
                ' extrude.
                points_string(UBound(points_string)) = "      <Placemark>" + vbNewLine + "           <name></name>" + vbNewLine + "           <TimeStamp>" + vbNewLine + "               <when>2018-01-01T" + temp_date.ToString("HH:mm:ss.fff") + "Z</when>" + vbNewLine + "           </TimeStamp>" + vbNewLine + "           <styleUrl>#Balloon_Style</styleUrl>" + vbNewLine + "           <ExtendedData>" + vbNewLine + "                <Data name=""UTC"">" + vbNewLine + "                    <value>" + temp_date.ToString("HH:mm:ss.fff") + "</value>" + vbNewLine + "                </Data>" + vbNewLine + "                <Data name=""Height"">" + vbNewLine + "                    <value>" + altitude.ToString("0.00", CultureInfo.InvariantCulture) + " m</value>" + vbNewLine + "                </Data>" + vbNewLine + "                <Data name=""2D_Speed"">" + vbNewLine + "                    <value>" + D2_speed.ToString("0.00", CultureInfo.InvariantCulture) + " m/sec</value>" + vbNewLine + "                </Data>" + vbNewLine + "                <Data name=""3D Speed"">" + vbNewLine + "                    <value>" + D3_speed.ToString("0.00", CultureInfo.InvariantCulture) + " m/sec</value>" + vbNewLine + "                </Data>" + vbNewLine + "                <Data name=""2D_ACC"">" + vbNewLine + "                    <value>" + acc_2D.ToString("0.00", CultureInfo.InvariantCulture) + " m/sec²</value>" + vbNewLine + "                </Data>" + vbNewLine + "                <Data name=""3D ACC"">" + vbNewLine + "                    <value>" + acc_3D.ToString("0.00", CultureInfo.InvariantCulture) + " m/sec²</value>" + vbNewLine + "                </Data>" + vbNewLine + "           </ExtendedData>" + vbNewLine + "           <Point>" + vbNewLine + "              <coordinates>" + longitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + latitude.ToString("0.000000000", CultureInfo.InvariantCulture) + "," + altitude.ToString("0.00", CultureInfo.InvariantCulture) + "</coordinates>" + vbNewLine + "              <altitudeMode>relativeToGround</altitudeMode>" + vbNewLine + "              <extrude>1</extrude>" + vbNewLine + "           </Point>" + vbNewLine + "      </Placemark>"
            End If
        End If
    End Sub 'Parses NMEA data from the logger
    'This Subprogram calculates the distance between 2 coordinates
    Function distance(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double, unit As Char) As Double ' {''::type "the type of unit you will receive" type: M for miles K for kilometers}"
        ' Spherical law of cosines: the cosine of the central angle from both latitudes and the
        ' longitude difference, then Acos to the angle, converted to degrees and then to a length.
        Dim theta As Double
        theta = lon1 - lon2
        distance = Math.Sin(deg2rad(lat1)) * Math.Sin(deg2rad(lat2)) + Math.Cos(deg2rad(lat1)) * Math.Cos(deg2rad(lat2)) * Math.Cos(deg2rad(theta))
        ' Rounding can lift the sum just above 1 when the two points coincide, and Math.Acos
        ' returns NaN above 1, so the sum is kept within 1.
        distance = Math.Acos(Math.Min(distance, 1))
        ' Central angle in degrees; times 60 gives nautical miles, and times 1.1515 statute miles.
        distance = rad2deg(distance)
        ' Example: points 0.00001° of latitude apart give 0.0006 arc-minutes, 0.00069 miles and,
        ' for K, 0.00111 km, about 1.11 m.
        distance = distance * 60 * 1.1515
        ' Any unit other than K or N leaves statute miles; every call shown here passes K.
        If unit = "K" Then
            distance = distance * 1.609344
        ElseIf unit = "N" Then
            distance = distance * 0.8684
        End If
    End Function
    ''' <summary>
    ''' Degrees to radians for the trigonometric functions.
    ''' </summary>
    Private Function deg2rad(deg As Double) As Double
        Return deg * Math.PI / 180
    End Function
    ''' <summary>
    ''' Radians back to degrees, so the angle can go through the arc-minute step.
    ''' </summary>
    Private Function rad2deg(rad As Double) As Double
        Return rad / Math.PI * 180.0
    End Function

    ' Add a file to a ZIP the archives.
    Private Sub AddToArchive(zip As Package, fileToAdd As String)
        'Replace spaces with an underscore (_).
        Dim uriFileName As String = fileToAdd.Replace(" ", "_")
        'A Uri always starts with a forward slash "/".
        Dim zipUri As String = String.Concat("/", IO.Path.GetFileName(uriFileName))

        ' The part name is a slash plus the bare file name, such as /MERGED_3D_0.KML, so the
        ' archive keeps no folders, and a second file with the same name gives the same part name.
        Dim partUri As New Uri(zipUri, UriKind.Relative)
        ' Every part is labelled with the zip MIME type whatever it holds; the package records it
        ' in its content-types part.
        Dim contentType As String = Net.Mime.MediaTypeNames.Application.Zip

        ' The PackagePart contains the information:
        ' Where to extract the file when it's extracted (partUri)
        ' The type of content stream (MIME type):
        ' The type of compression:
        ' Compress the file (Normal)
        Dim pkgPart As PackagePart = zip.CreatePart(partUri, contentType, CompressionOption.Normal)

        ' Read all of the bytes from the file to add to the archive.
        '      Copy the data to the PackagePart using a stream object
        Dim bites As Byte() = File.ReadAllBytes(fileToAdd)
        ' The whole file is loaded into memory and then written; the part stream stays open here,
        ' and the caller closes the package afterwards.
        pkgPart.GetStream().Write(bites, 0, bites.Length)
    End Sub

    ''' <summary>
    ''' Checks the basic altitude as it is typed; text Double.Parse rejects shows an error balloon
    ''' for 2.5 s and resets the box to 0.
    ''' </summary>
    Private Sub TextBox_BasicAltitude_TextChanged(sender As Object, e As EventArgs) Handles TextBox_BasicAltitude.TextChanged
        If TextBox_BasicAltitude.Text <> "" Then
            Try
                ' NumberStyles.Any accepts signs, thousands separators, currency symbols and
                ' exponents under the culture set in Load, so 1,250.5 reads as 1250.5.
                basic_altitude = Double.Parse(TextBox_BasicAltitude.Text, NumberStyles.Any)
            Catch ex As Exception
                ' A new balloon is made on each failure, shown 80 pixels above the box.
                Dim errorTip As New ToolTip
                errorTip.IsBalloon = True
                errorTip.UseFading = True
                errorTip.ToolTipIcon = ToolTipIcon.Error
                errorTip.ToolTipTitle = "ONLY NUMBERS"
                errorTip.Show("Style is not a valid value", TextBox_BasicAltitude, New Point(0, -80), 2500)
                ' Setting Text raises TextChanged again; 0 parses, so the handler runs once more
                ' and stops there.
                TextBox_BasicAltitude.Text = "0"
            End Try
        End If
    End Sub

End Class
