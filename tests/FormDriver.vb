Imports System.Reflection
Imports System.Xml.Linq

''' <summary>
''' Drives the real form as a user does: a temporary program folder holding LOGS\RAW and
''' point.png is made current, the form is shown so that its Load handler runs, and a button
''' press gets the names typed into the text boxes and the folder that the file dialogs set.
''' Every test runs on the same thread, since Load takes a named mutex.
''' </summary>
Public MustInherit Class FormDriver
    Protected Form As GARVEVEL_APP
    Protected ProgramFolder As String
    Protected RawFolder As String
    Private StartFolder As String

    <SetUp>
    Public Sub ShowForm()
        StartFolder = Directory.GetCurrentDirectory()
        ProgramFolder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        RawFolder = Path.Combine(ProgramFolder, "LOGS", "RAW")
        Directory.CreateDirectory(RawFolder)
        File.Copy(Path.Combine(TestContext.CurrentContext.TestDirectory, "point.png"), Path.Combine(ProgramFolder, "point.png"))
        Directory.SetCurrentDirectory(ProgramFolder)
        Form = New GARVEVEL_APP()
        Form.Show()
        Application.DoEvents()
    End Sub

    <TearDown>
    Public Sub CloseForm()
        Form.Close()
        Form.Dispose()
        Directory.SetCurrentDirectory(StartFolder)
        Directory.Delete(ProgramFolder, True)
    End Sub

    ''' <summary>A GGA sentence; position as "4807.0380,N" and "01131.0000,E".</summary>
    Protected Shared Function Gga(time As String, lat As String, lon As String, alt As String, geoid As String) As String
        Return "$GPGGA," & time & "," & lat & "," & lon & ",1,08,0.9," & alt & ",M," & geoid & ",M,,*47"
    End Function

    Protected Const NoFix As String = "$GPGGA,123519.300,,,,,0,00,,,M,,M,,*66"

    Protected Sub WriteLog(number As Integer, ParamArray lines() As String)
        File.WriteAllLines(Path.Combine(RawFolder, "GDL_" & number.ToString("D4") & ".LOG"), lines)
    End Sub

    Protected Sub Press(button As Button, firstFile As String, lastFile As String)
        Form.TextBox_FirstFile.Text = firstFile
        Form.TextBox_LastFile.Text = lastFile
        For Each name In {"StartFilePath", "EndFilePath"}
            GetType(GARVEVEL_APP).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Form, RawFolder)
        Next
        button.PerformClick()
    End Sub

    Protected Function Output(name As String) As String
        Return Path.Combine(ProgramFolder, "LOGS", name)
    End Function

    Protected Shared ReadOnly KmlNs As XNamespace = "http://www.opengis.net/kml/2.2"

    ''' <summary>The lon,lat,alt tuples of a KML coordinates element.</summary>
    Protected Shared Function Tuples(coordinates As XElement) As String()
        Return coordinates.Value.Split({vbCr, vbLf, " "}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Protected Function Report() As String
        Return Form.TextBox_Data.Text
    End Function
End Class
