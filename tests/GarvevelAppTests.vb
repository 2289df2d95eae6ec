Imports System.ComponentModel
Imports System.Globalization
Imports System.IO.Compression
Imports System.Threading
Imports System.Xml.Linq

Public Class StartTests
    Inherits FormDriver

    <Test>
    Public Sub FormStartsWithItsControlsTooltipsAndIcon()
        Assert.That(Form.Visible, Iz.True)
        ' Load is expected to switch the thread culture to en-US, and later tests depend on that
        ' when they turn the basic altitude into text with ToString().
        Assert.That(Thread.CurrentThread.CurrentCulture.Name, Iz.EqualTo("en-US"))
        Assert.That(Form.Controls.Count, Iz.EqualTo(16))
        ' Each tooltip must be non-empty and equal to the string stored in the form's resources
        ' under the control's name plus ".ToolTip".
        Dim resources As New ComponentResourceManager(GetType(GARVEVEL_APP))
        For Each control As Control In {Form.Button_KMZ, Form.Button_KMZ_G, Form.Button_KMZ_R, Form.Button_KML_R, Form.TextBox_BasicAltitude}
            Dim tip = Form.ToolTip1.GetToolTip(control)
            Assert.That(tip, Iz.Not.Empty)
            Assert.That(tip, Iz.EqualTo(resources.GetString(control.Name & ".ToolTip")))
        Next
        Assert.That(Form.Icon.Size, Iz.EqualTo(New Drawing.Size(16, 16)))
    End Sub
End Class

''' <summary>
''' Checks each kind of output made from a short series of logs: the merged LOG, the TXT table, and
''' the KML and KMZ tracks in their three altitude modes.
''' </summary>
Public Class CreateTests
    Inherits FormDriver

    ' 0.006 minutes of latitude between the points below: 0.0001 degrees, which the program's
    ' spherical distance (60 * 1.1515 statute miles of 1.609344 km a degree) makes 11.119 m.
    Private Shared ReadOnly StepMetres As Double = 0.0001 * 60 * 1.1515 * 1.609344 * 1000
    ' The same step with the 4 m climb between the second and the third point.
    Private Shared ReadOnly Step3DMetres As Double = Math.Sqrt(StepMetres ^ 2 + 4 ^ 2)

    <Test>
    Public Sub CreateLogMergesTheSeriesInOrder()
        ' Leading and trailing spaces are cut and blank or whitespace-only lines are dropped, so
        ' the merge keeps exactly the four sentences in file order.
        WriteLog(1, "  $GPGGA,1  ", "", "$GPGGA,2")
        WriteLog(2, "   ", "$GPGGA,3")
        WriteLog(3, "$GPGGA,4", "")
        Press(Form.Button_LOG, "GDL_0001.LOG", "GDL_0003.LOG")
        Assert.That(File.ReadAllLines(Output("MERGED_0.LOG")), Iz.EqualTo({"$GPGGA,1", "$GPGGA,2", "$GPGGA,3", "$GPGGA,4"}))
        ' The report names each appended file and then the output file, with the last append
        ' directly before it.
        Assert.That(Report(), Does.Contain("Append GDL_0003.LOG ... OK" & vbCrLf & "MERGED_0.LOG ... OK"))
    End Sub

    <Test>
    Public Sub CreateTxtTabulatesPositionsAltitudesAndMotion()
        ' The average box is cleared so that the written positions are the raw fixes, not smoothed
        ' ones.
        Form.CheckBox_MA.Checked = False
        Form.TextBox_BasicAltitude.Text = "300"
        ' 3352.1280,S is 33 + 52.128/60 = 33.8688 degrees, negative for south. 15112.6000,W is 151
        ' + 12.6/60 = 151.21, negative for west. The samples are 0.1 s apart and climb 2 m, then 4
        ' m.
        WriteLog(1, Gga("123519.000", "3352.1280,S", "15112.6000,W", "350.0", "20.0"), Gga("123519.100", "3352.1340,S", "15112.6000,W", "352.0", "20.0"))
        WriteLog(2, Gga("123519.200", "3352.1400,S", "15112.6000,W", "356.0", "20.0"))
        Press(Form.Button_TXT, "GDL_0001.LOG", "GDL_0002.LOG")
        Dim rows = File.ReadAllLines(Output("MERGED_0.TXT"))
        ' One header row plus one row for each of the three fixes across both files.
        Assert.That(rows.Length, Iz.EqualTo(4))
        Assert.That(rows(0), Iz.EqualTo("Time(UTC),Longitude,Latitude,Altitude(WGS84 ellipsoid),GeoID(Mean sea level),Height(Orthometric height),Altitude(Relative),Distance(2D),Speed(2D),Acceleration(2D),Distance(3D),Speed(3D),Acceleration(3D)"))
        ' Height is altitude less geoid, 350 - 20 = 330. The relative altitude is altitude less
        ' the basic altitude, 350 - 300 = 50. The motion columns of the first row are all zero.
        Assert.That(rows(1), Iz.EqualTo("12:35:19.000,-151.210000000,-33.868800000,350.00,20.00,330.00,50.00,0.00,0.00,0.00,0.00,0.00,0.00"))
        ' The first distance is reported on the third sample, between the second and the third.
        Dim row = rows(3).Split(","c)
        Assert.That(String.Join(",", row.Take(7)), Iz.EqualTo("12:35:19.200,-151.210000000,-33.869000000,356.00,20.00,336.00,56.00"))
        ' Over 0.1 s the 11.119 m step gives 111.19 m/s, and rising from zero to that speed within
        ' 0.1 s gives 1111.9 m/s². The 3D values use the step combined with the 4 m climb.
        Dim expected = {StepMetres, StepMetres / 0.1, StepMetres / 0.01, Step3DMetres, Step3DMetres / 0.1, Step3DMetres / 0.01}
        For column = 0 To 5
            ' The tolerance grows with the kind of column: 0.02 for distances, 0.04 for speeds and
            ' 0.06 for accelerations.
            Assert.That(Double.Parse(row(7 + column), CultureInfo.InvariantCulture), Iz.EqualTo(expected(column)).Within(0.02 * (1 + column Mod 3)))
        Next
        Assert.That(Report(), Does.EndWith("MERGED_0.TXT ... OK" & vbCrLf))
    End Sub

    ' Four fixes 11.119 m apart northward, climbing 2 m then 4 m, with an RMC sentence between
    ' the first and the second, and a sentence without a fix, a blank line and a GSV sentence
    ' between the third and the fourth.
    Private Sub WriteTrack()
        WriteLog(1, Gga("123519.000", "4807.0380,N", "01131.0000,E", "545.4", "47.0"), "$GPRMC,123519.000,A,4807.0380,N,01131.0000,E,022.4,084.4,230394,003.1,W*6A", Gga("123519.100", "4807.0440,N", "01131.0000,E", "547.4", "47.0"))
        WriteLog(2, Gga("123519.200", "4807.0500,N", "01131.0000,E", "551.4", "47.0"), "", NoFix, "$GPGSV,3,1,11,03,03,111,00,04,15,270,00,06,01,010,00,13,06,292,00*74")
        WriteLog(3, Gga("123519.400", "4807.0560,N", "01131.0000,E", "551.4", "47.0"))
    End Sub

    Private Shared Function TrackTuples(basicAltitude As Double) As String()
        Dim altitudes = {545.4, 547.4, 551.4, 551.4}
        ' 4807.0380,N is 48 + 7.038/60 = 48.1173, and each 0.006' step adds 0.0001, giving 48.1173
        ' to 48.1176. 01131.0000,E is 11 + 31/60 = 11.516666667. Only the four fixes give tuples,
        ' and each altitude drops by the basic altitude, e.g. 551.4 - 500 = 51.40.
        Return Enumerable.Range(0, 4).Select(Function(n) "11.516666667,48.11" & (73 + n).ToString() & "00000," & (altitudes(n) - basicAltitude).ToString("0.00", CultureInfo.InvariantCulture)).ToArray()
    End Function

    ''' <summary>
    ''' Each button writes its own file name and altitudeMode. Only the relative case uses a
    ''' non-zero basic altitude, which shows in the tuple altitudes.
    ''' </summary>
    <TestCase("Button_KML", "MERGED_3D_0.KML", "absolute", 0)>
    <TestCase("Button_KML_G", "MERGED_2D_0.KML", "clampToGround", 0)>
    <TestCase("Button_KML_R", "MERGED_3DR_0.KML", "relativeToGround", 500)>
    Public Sub CreateKmlWritesOneTupleForEachFix(button As String, name As String, mode As String, basicAltitude As Double)
        Form.CheckBox_MA.Checked = False
        Form.TextBox_BasicAltitude.Text = basicAltitude.ToString()
        WriteTrack()
        ' Controls is indexed by control name, which is why the cases pass the buttons as strings.
        Press(Form.Controls(button), "GDL_0001.LOG", "GDL_0003.LOG")
        Dim kml = XDocument.Load(Output(name))
        Assert.That(kml.Descendants(KmlNs + "altitudeMode").Single().Value, Iz.EqualTo(mode))
        Assert.That(Tuples(kml.Descendants(KmlNs + "coordinates").Single()), Iz.EqualTo(TrackTuples(basicAltitude)))
        Assert.That(Report(), Does.EndWith(name & " ... OK" & vbCrLf))
    End Sub

    ''' <summary>
    ''' thirdHeight differs by mode for the same fix of altitude 551.4 and geoid 47.0. The absolute
    ''' file shows 551.40, the ground file 551.4 - 47.0 = 504.40, and the relative file 551.4 - 500
    ''' = 51.40.
    ''' </summary>
    <TestCase("Button_KMZ", "MERGED_3D_0", "absolute", 0, "551.40")>
    <TestCase("Button_KMZ_G", "MERGED_2D_0", "clampToGround", 0, "504.40")>
    <TestCase("Button_KMZ_R", "MERGED_3DR_0", "relativeToGround", 500, "51.40")>
    Public Sub CreateKmzPacksTrackPointsAndIcon(button As String, name As String, mode As String, basicAltitude As Double, thirdHeight As String)
        Form.CheckBox_MA.Checked = False
        Form.TextBox_BasicAltitude.Text = basicAltitude.ToString()
        WriteTrack()
        Press(Form.Controls(button), "GDL_0001.LOG", "GDL_0003.LOG")
        Assert.That(Report(), Does.EndWith(name & ".KMZ ... OK" & vbCrLf))
        ' The KML ends up only inside the archive, with no loose KML left in LOGS.
        Assert.That(Directory.GetFiles(Output(""), "*.KML"), Iz.Empty)
        Dim kml As XDocument
        Using zip = ZipFile.OpenRead(Output(name & ".KMZ"))
            Assert.That(zip.Entries.Select(Function(entry) entry.FullName), Does.Contain(name & ".KML").And.Contain("point.png"))
            Using stream = zip.GetEntry(name & ".KML").Open()
                kml = XDocument.Load(stream)
            End Using
        End Using
        ' The balloon style names the icon by its bare entry name, which resolves because
        ' point.png is packed in the same archive.
        Assert.That(kml.Descendants(KmlNs + "Style").Single(Function(style) style.Attribute("id").Value = "Balloon_Style").Descendants(KmlNs + "href").Single().Value, Iz.EqualTo("point.png"))
        Dim track = kml.Descendants(KmlNs + "LineString").Single()
        Assert.That(track.Element(KmlNs + "altitudeMode").Value, Iz.EqualTo(mode))
        Assert.That(Tuples(track.Element(KmlNs + "coordinates")), Iz.EqualTo(TrackTuples(basicAltitude)))
        ' There is one Point per fix, in track order, each with the same coordinates and mode as
        ' the line.
        Dim points = kml.Descendants(KmlNs + "Point").ToArray()
        Assert.That(points.Select(Function(point) point.Element(KmlNs + "coordinates").Value), Iz.EqualTo(TrackTuples(basicAltitude)))
        Assert.That(points.Select(Function(point) point.Element(KmlNs + "altitudeMode").Value).Distinct(), Iz.EqualTo({mode}))
        ' The third point carries the first speeds, over the 11.119 m step and the 4 m climb.
        Dim data = points(2).Parent.Descendants(KmlNs + "Data").ToDictionary(Function(d) d.Attribute("name").Value, Function(d) d.Value.Trim())
        Assert.That(data("UTC"), Iz.EqualTo("12:35:19.200"))
        Assert.That(data("Height"), Iz.EqualTo(thirdHeight & " m"))
        Dim expected = {StepMetres / 0.1, Step3DMetres / 0.1, StepMetres / 0.01, Step3DMetres / 0.01}
        Dim names = {"2D_Speed", "3D Speed", "2D_ACC", "3D ACC"}
        For n = 0 To 3
            ' The units are stripped before parsing. Speeds are allowed 0.05 and accelerations
            ' 0.1.
            Assert.That(Double.Parse(data(names(n)).Replace(If(n < 2, " m/sec", " m/sec²"), ""), CultureInfo.InvariantCulture), Iz.EqualTo(expected(n)).Within(0.05 * (1 + n \ 2)), names(n))
        Next
    End Sub
End Class

''' <summary>
''' Checks how wrong choices and broken input stop a run, and what is left behind when they do.
''' </summary>
Public Class RuleTests
    Inherits FormDriver

    ''' <summary>
    ''' The cases are a missing first file, a missing last file, a last file numbered before the
    ''' first, and a last file whose name lies outside the numbered series.
    ''' </summary>
    <TestCase("GDL_0009.LOG", "GDL_0002.LOG", "Start File Exists ... ERROR")>
    <TestCase("GDL_0001.LOG", "GDL_0009.LOG", "End File Exists ... ERROR")>
    <TestCase("GDL_0002.LOG", "GDL_0001.LOG", "File Order ... ERROR")>
    <TestCase("GDL_0001.LOG", "GDL_0002 - Copy.LOG", "File Order ... ERROR")>
    Public Sub WrongChoiceStopsBeforeAnythingIsWritten(firstFile As String, lastFile As String, message As String)
        WriteLog(1, "$GPGGA,1")
        WriteLog(2, "$GPGGA,2")
        ' The copy exists, so the last case fails on order rather than on existence.
        File.Copy(Path.Combine(RawFolder, "GDL_0002.LOG"), Path.Combine(RawFolder, "GDL_0002 - Copy.LOG"))
        Press(Form.Button_LOG, firstFile, lastFile)
        Assert.That(Report(), Does.EndWith(message & vbCrLf & "Stop" & vbCrLf))
        ' Output("") is the LOGS folder. RAW is a folder, not a file, so no output file may appear
        ' there at all.
        Assert.That(Directory.GetFiles(Output("")), Iz.Empty)
    End Sub

    <Test>
    Public Sub MissingLogsFolderStopsAtTheOutputFile()
        ' The raw files move to a folder outside LOGS, which Press hands to the form, and LOGS is
        ' then removed. The chosen file still exists, but the output file cannot be created.
        RawFolder = Path.Combine(ProgramFolder, "RAW")
        Directory.CreateDirectory(RawFolder)
        Directory.Delete(Output(""), True)
        WriteLog(1, "$GPGGA,1")
        Press(Form.Button_TXT, "GDL_0001.LOG", "GDL_0001.LOG")
        Assert.That(Report(), Does.EndWith("Create Output File ... ERROR" & vbCrLf & "Stop" & vbCrLf))
    End Sub

    <Test>
    Public Sub GapInTheSeriesStopsAtTheMissingFile()
        WriteLog(1, "$GPGGA,1")
        WriteLog(3, "$GPGGA,3")
        Press(Form.Button_LOG, "GDL_0001.LOG", "GDL_0003.LOG")
        ' A missing number stops the run at that file, and the output keeps what was appended
        ' before it.
        Assert.That(Report(), Does.EndWith("Append GDL_0001.LOG ... OK" & vbCrLf & "Append GDL_0002.LOG ... ERROR" & vbCrLf & "Stop" & vbCrLf))
        Assert.That(File.ReadAllLines(Output("MERGED_0.LOG")), Iz.EqualTo({"$GPGGA,1"}))
    End Sub

    <Test>
    Public Sub BrokenSentenceStopsTheMergeAndKeepsTheRowsBefore()
        ' A logger switched off while writing leaves its last sentence cut short.
        WriteLog(1, Gga("123519.000", "4807.0380,N", "01131.0000,E", "545.4", "47.0"), Gga("123519.100", "4807.0440,N", "01131.0000,E", "547.4", "47.0"), "$GPGGA,123519.200,4807.05")
        Press(Form.Button_TXT, "GDL_0001.LOG", "GDL_0001.LOG")
        Assert.That(Report(), Does.EndWith("Append GDL_0001.LOG ... ERROR" & vbCrLf & "Stop" & vbCrLf))
        ' The cut sentence marks its file as an error, yet the header and both complete fixes stay
        ' in the TXT.
        Assert.That(File.ReadAllLines(Output("MERGED_0.TXT")).Select(Function(row) row.Split(","c)(0)), Iz.EqualTo({"Time(UTC)", "12:35:19.000", "12:35:19.100"}))
    End Sub

    <Test>
    Public Sub OutputTakesTheNextFreeNumber()
        ' An existing MERGED_0.LOG must stay untouched, so the output takes number 1.
        File.WriteAllText(Output("MERGED_0.LOG"), "earlier")
        WriteLog(1, "$GPGGA,1")
        Press(Form.Button_LOG, "GDL_0001.LOG", "GDL_0001.LOG")
        Assert.That(File.ReadAllText(Output("MERGED_0.LOG")), Iz.EqualTo("earlier"))
        Assert.That(File.ReadAllLines(Output("MERGED_1.LOG")), Iz.EqualTo({"$GPGGA,1"}))
        Assert.That(Report(), Does.EndWith("MERGED_1.LOG ... OK" & vbCrLf))
    End Sub

    ''' <summary>
    ''' The fixes are one second apart at 10, 11, 12 and 13 degrees east. With averaging, the
    ''' expected values are the means of up to the last three: 10, (10+11)/2 = 10.5, (10+11+12)/3 =
    ''' 11 and (11+12+13)/3 = 12.
    ''' </summary>
    <TestCase(True, New Double() {10, 10.5, 11, 12})>
    <TestCase(False, New Double() {10, 11, 12, 13})>
    Public Sub AverageBoxSmoothsPositions(average As Boolean, longitudes As Double())
        Form.CheckBox_MA.Checked = average
        WriteLog(1, {"01000.0000,E", "01100.0000,E", "01200.0000,E", "01300.0000,E"}.Select(Function(lon, n) Gga("12351" & n & ".000", "4807.0380,N", lon, "545.4", "47.0")).ToArray())
        Press(Form.Button_KML, "GDL_0001.LOG", "GDL_0001.LOG")
        Dim written = Tuples(XDocument.Load(Output("MERGED_3D_0.KML")).Descendants(KmlNs + "coordinates").Single())
        Assert.That(written.Select(Function(t) Double.Parse(t.Split(","c)(0), CultureInfo.InvariantCulture)), Iz.EqualTo(longitudes).Within(0.000000001))
    End Sub

    <Test>
    Public Sub StandingStillGivesZeroMotion()
        ' At 33° 52.1340' S the cosine law's sum for two coinciding points rounds above 1.
        Form.CheckBox_MA.Checked = False
        WriteLog(20, Enumerable.Range(0, 5).Select(Function(n) Gga("123519." & n & "00", "3352.1340,S", "15112.5520,W", "35.0", "47.0")).ToArray())
        Press(Form.Button_TXT, "GDL_0020.LOG", "GDL_0020.LOG")
        Dim rows = File.ReadAllLines(Output("MERGED_0.TXT")).Skip(1).ToArray()
        Assert.That(rows.Length, Iz.EqualTo(5))
        ' Skipping the first seven columns leaves the six distance, speed and acceleration
        ' columns, which must read 0.00 in every row.
        Assert.That(rows.Select(Function(row) String.Join(",", row.Split(","c).Skip(7))), Iz.All.EqualTo("0.00,0.00,0.00,0.00,0.00,0.00"))
    End Sub

    <TestCase("Button_KML", "MERGED_3D_0.KML")>
    <TestCase("Button_KMZ", "MERGED_3D_0.KMZ")>
    Public Sub EmptyFileEndsTheSeriesAndTheTrackIsFinished(button As String, name As String)
        Form.CheckBox_MA.Checked = False
        WriteLog(30, Gga("123519.000", "4807.0380,N", "01131.0000,E", "545.4", "47.0"), Gga("123519.100", "4807.0440,N", "01131.0000,E", "547.4", "47.0"))
        ' The empty GDL_0031.LOG ends the series, so neither it nor GDL_0032.LOG is appended, and
        ' the fix in GDL_0032 never reaches the track.
        WriteLog(31)
        WriteLog(32, Gga("123519.200", "4807.0500,N", "01131.0000,E", "551.4", "47.0"))
        Press(Form.Controls(button), "GDL_0030.LOG", "GDL_0032.LOG")
        ' The report goes straight from the last append to the output, with no error or Stop line.
        Assert.That(Report(), Does.EndWith("Append GDL_0030.LOG ... OK" & vbCrLf & name & " ... OK" & vbCrLf))
        Assert.That(Directory.GetFiles(Output("")).Select(Function(f) Path.GetFileName(f)), Iz.EqualTo({name}))
        Dim kml As XDocument
        If name.EndsWith(".KML") Then
            kml = XDocument.Load(Output(name))
        Else
            Using zip = ZipFile.OpenRead(Output(name)), stream = zip.GetEntry("MERGED_3D_0.KML").Open()
                kml = XDocument.Load(stream)
            End Using
        End If
        Assert.That(Tuples(kml.Descendants(KmlNs + "LineString").Single().Element(KmlNs + "coordinates")), Iz.EqualTo({"11.516666667,48.117300000,545.40", "11.516666667,48.117400000,547.40"}))
    End Sub

    <Test>
    Public Sub BasicAltitudeBoxTakesOnlyNumbers()
        Form.TextBox_BasicAltitude.Text = "-12.5"
        Assert.That(Form.TextBox_BasicAltitude.Text, Iz.EqualTo("-12.5"))
        Form.TextBox_BasicAltitude.Text = "12a"
        ' -12.5 is kept, while text that is not a number is replaced by 0 as soon as it is set.
        Assert.That(Form.TextBox_BasicAltitude.Text, Iz.EqualTo("0"))
    End Sub
End Class
