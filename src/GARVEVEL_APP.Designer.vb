<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GARVEVEL_APP
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GARVEVEL_APP))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Button_KML = New System.Windows.Forms.Button()
        Me.TextBox_Data = New System.Windows.Forms.TextBox()
        Me.Button_FirstFile = New System.Windows.Forms.Button()
        Me.Button_LastFile = New System.Windows.Forms.Button()
        Me.Button_LOG = New System.Windows.Forms.Button()
        Me.Button_TXT = New System.Windows.Forms.Button()
        Me.Button_KML_G = New System.Windows.Forms.Button()
        Me.Button_KMZ = New System.Windows.Forms.Button()
        Me.Button_KMZ_G = New System.Windows.Forms.Button()
        Me.Button_KMZ_R = New System.Windows.Forms.Button()
        Me.Button_KML_R = New System.Windows.Forms.Button()
        Me.TextBox_BasicAltitude = New System.Windows.Forms.TextBox()
        Me.TextBox_FirstFile = New System.Windows.Forms.TextBox()
        Me.TextBox_LastFile = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CheckBox_MA = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'ToolTip1
        '
        Me.ToolTip1.AutoPopDelay = 15000
        Me.ToolTip1.InitialDelay = 500
        Me.ToolTip1.ReshowDelay = 100
        Me.ToolTip1.ShowAlways = True
        Me.ToolTip1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        '
        'Button_KML
        '
        Me.Button_KML.BackColor = System.Drawing.Color.MediumTurquoise
        Me.Button_KML.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Button_KML.Location = New System.Drawing.Point(230, 62)
        Me.Button_KML.Name = "Button_KML"
        Me.Button_KML.Size = New System.Drawing.Size(80, 48)
        Me.Button_KML.TabIndex = 45
        Me.Button_KML.Text = "CREATE KML (ABSOLUTE)"
        Me.ToolTip1.SetToolTip(Me.Button_KML, "Creates a Google Earth kml file with all data extracted and " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "merged and altitude is" & _
        " relative to the sea level (3D path).")
        Me.Button_KML.UseVisualStyleBackColor = False
        '
        'TextBox_Data
        '
        Me.TextBox_Data.Location = New System.Drawing.Point(5, 5)
        Me.TextBox_Data.MaxLength = 120000
        Me.TextBox_Data.Multiline = True
        Me.TextBox_Data.Name = "TextBox_Data"
        Me.TextBox_Data.ReadOnly = True
        Me.TextBox_Data.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox_Data.Size = New System.Drawing.Size(221, 201)
        Me.TextBox_Data.TabIndex = 10
        Me.ToolTip1.SetToolTip(Me.TextBox_Data, "This text box shows the incoming data stream." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "All dat" & _
        "a is being automatically saved in " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "TEMP.LOG in the main program folder.")
        Me.TextBox_Data.WordWrap = False
        '
        'Button_FirstFile
        '
        Me.Button_FirstFile.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Button_FirstFile.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Button_FirstFile.Location = New System.Drawing.Point(230, 4)
        Me.Button_FirstFile.Name = "Button_FirstFile"
        Me.Button_FirstFile.Size = New System.Drawing.Size(115, 24)
        Me.Button_FirstFile.TabIndex = 64
        Me.Button_FirstFile.Text = "SELECT FIRST FILE"
        Me.ToolTip1.SetToolTip(Me.Button_FirstFile, "Select the first file from the series to be merged." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "The F" & _
        "irst File’s sequential number should be smaller " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "or equal to the Last File’s sequential number." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        Me.Button_FirstFile.UseVisualStyleBackColor = True
        '
        'Button_LastFile
        '
        Me.Button_LastFile.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Button_LastFile.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Button_LastFile.Location = New System.Drawing.Point(230, 32)
        Me.Button_LastFile.Name = "Button_LastFile"
        Me.Button_LastFile.Size = New System.Drawing.Size(115, 24)
        Me.Button_LastFile.TabIndex = 65
        Me.Button_LastFile.Text = "SELECT LAST FILE"
        Me.ToolTip1.SetToolTip(Me.Button_LastFile, "Select the last file from the series to be merged." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "The L" & _
        "ast File’s sequential number should be smaller " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "or equal to the First File’s sequential number." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        Me.Button_LastFile.UseVisualStyleBackColor = True
        '
        'Button_LOG
        '
        Me.Button_LOG.BackColor = System.Drawing.Color.MediumTurquoise
        Me.Button_LOG.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Button_LOG.Location = New System.Drawing.Point(392, 62)
        Me.Button_LOG.Name = "Button_LOG"
        Me.Button_LOG.Size = New System.Drawing.Size(80, 48)
        Me.Button_LOG.TabIndex = 66
        Me.Button_LOG.Text = "CREATE LOG"
        Me.ToolTip1.SetToolTip(Me.Button_LOG, "Creates a plain LOG file with all NMEA data merged.")
        Me.Button_LOG.UseVisualStyleBackColor = False
        '
        'Button_TXT
        '
        Me.Button_TXT.BackColor = System.Drawing.Color.MediumTurquoise
        Me.Button_TXT.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Button_TXT.Location = New System.Drawing.Point(392, 111)
        Me.Button_TXT.Name = "Button_TXT"
        Me.Button_TXT.Size = New System.Drawing.Size(80, 48)
        Me.Button_TXT.TabIndex = 69
        Me.Button_TXT.Text = "CREATE TXT"
        Me.ToolTip1.SetToolTip(Me.Button_TXT, "Creates a plain text file with all coordinates and altitude, " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "extracted and merged, and some additio" & _
        "nal information.")
        Me.Button_TXT.UseVisualStyleBackColor = False
        '
        'Button_KML_G
        '
        Me.Button_KML_G.BackColor = System.Drawing.Color.MediumTurquoise
        Me.Button_KML_G.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Button_KML_G.Location = New System.Drawing.Point(230, 111)
        Me.Button_KML_G.Name = "Button_KML_G"
        Me.Button_KML_G.Size = New System.Drawing.Size(80, 48)
        Me.Button_KML_G.TabIndex = 70
        Me.Button_KML_G.Text = "CREATE KML (GROUNDED)"
        Me.ToolTip1.SetToolTip(Me.Button_KML_G, "Creates a Google Earth kml file with all data extracted " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "and merged, and the altitude is ignored" & _
        " (2D path).")
        Me.Button_KML_G.UseVisualStyleBackColor = False
        '
        'Button_KMZ
        '
        Me.Button_KMZ.BackColor = System.Drawing.Color.MediumTurquoise
        Me.Button_KMZ.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Button_KMZ.Location = New System.Drawing.Point(311, 62)
        Me.Button_KMZ.Name = "Button_KMZ"
        Me.Button_KMZ.Size = New System.Drawing.Size(80, 48)
        Me.Button_KMZ.TabIndex = 71
        Me.Button_KMZ.Text = "CREATE KMZ (ABSOLUTE)"
        Me.ToolTip1.SetToolTip(Me.Button_KMZ, resources.GetString("Button_KMZ.ToolTip"))
        Me.Button_KMZ.UseVisualStyleBackColor = False
        '
        'Button_KMZ_G
        '
        Me.Button_KMZ_G.BackColor = System.Drawing.Color.MediumTurquoise
        Me.Button_KMZ_G.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Button_KMZ_G.Location = New System.Drawing.Point(311, 111)
        Me.Button_KMZ_G.Name = "Button_KMZ_G"
        Me.Button_KMZ_G.Size = New System.Drawing.Size(80, 48)
        Me.Button_KMZ_G.TabIndex = 72
        Me.Button_KMZ_G.Text = "CREATE KMZ (GROUNDED)"
        Me.ToolTip1.SetToolTip(Me.Button_KMZ_G, resources.GetString("Button_KMZ_G.ToolTip"))
        Me.Button_KMZ_G.UseVisualStyleBackColor = False
        '
        'Button_KMZ_R
        '
        Me.Button_KMZ_R.BackColor = System.Drawing.Color.MediumTurquoise
        Me.Button_KMZ_R.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Button_KMZ_R.Location = New System.Drawing.Point(311, 160)
        Me.Button_KMZ_R.Name = "Button_KMZ_R"
        Me.Button_KMZ_R.Size = New System.Drawing.Size(80, 48)
        Me.Button_KMZ_R.TabIndex = 74
        Me.Button_KMZ_R.Text = "CREATE KMZ (RELATIVE)"
        Me.ToolTip1.SetToolTip(Me.Button_KMZ_R, resources.GetString("Button_KMZ_R.ToolTip"))
        Me.Button_KMZ_R.UseVisualStyleBackColor = False
        '
        'Button_KML_R
        '
        Me.Button_KML_R.BackColor = System.Drawing.Color.MediumTurquoise
        Me.Button_KML_R.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Button_KML_R.Location = New System.Drawing.Point(230, 160)
        Me.Button_KML_R.Name = "Button_KML_R"
        Me.Button_KML_R.Size = New System.Drawing.Size(80, 48)
        Me.Button_KML_R.TabIndex = 73
        Me.Button_KML_R.Text = "CREATE KML (RELATIVE)"
        Me.ToolTip1.SetToolTip(Me.Button_KML_R, resources.GetString("Button_KML_R.ToolTip"))
        Me.Button_KML_R.UseVisualStyleBackColor = False
        '
        'TextBox_BasicAltitude
        '
        Me.TextBox_BasicAltitude.Location = New System.Drawing.Point(420, 162)
        Me.TextBox_BasicAltitude.Name = "TextBox_BasicAltitude"
        Me.TextBox_BasicAltitude.Size = New System.Drawing.Size(52, 20)
        Me.TextBox_BasicAltitude.TabIndex = 76
        Me.TextBox_BasicAltitude.Text = "0"
        Me.TextBox_BasicAltitude.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.TextBox_BasicAltitude, resources.GetString("TextBox_BasicAltitude.ToolTip"))
        '
        'TextBox_FirstFile
        '
        Me.TextBox_FirstFile.Location = New System.Drawing.Point(350, 6)
        Me.TextBox_FirstFile.Name = "TextBox_FirstFile"
        Me.TextBox_FirstFile.Size = New System.Drawing.Size(122, 20)
        Me.TextBox_FirstFile.TabIndex = 67
        '
        'TextBox_LastFile
        '
        Me.TextBox_LastFile.Location = New System.Drawing.Point(350, 34)
        Me.TextBox_LastFile.Name = "TextBox_LastFile"
        Me.TextBox_LastFile.Size = New System.Drawing.Size(122, 20)
        Me.TextBox_LastFile.TabIndex = 68
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.Label1.Location = New System.Drawing.Point(392, 163)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(29, 15)
        Me.Label1.TabIndex = 75
        Me.Label1.Text = "BA="
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'CheckBox_MA
        '
        Me.CheckBox_MA.AutoSize = True
        Me.CheckBox_MA.Checked = True
        Me.CheckBox_MA.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_MA.ForeColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.CheckBox_MA.Location = New System.Drawing.Point(392, 188)
        Me.CheckBox_MA.Name = "CheckBox_MA"
        Me.CheckBox_MA.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.CheckBox_MA.Size = New System.Drawing.Size(81, 17)
        Me.CheckBox_MA.TabIndex = 77
        Me.CheckBox_MA.Text = "     Average"
        Me.ToolTip1.SetToolTip(Me.CheckBox_MA, "Will apply a moving average with a window of 3 to coordinates " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "and additional moving average of " & _
        "2 to speed. ")
        Me.CheckBox_MA.UseVisualStyleBackColor = True
        '
        'GARVEVEL_APP
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.Color.Navy
        Me.ClientSize = New System.Drawing.Size(476, 212)
        Me.Controls.Add(Me.CheckBox_MA)
        Me.Controls.Add(Me.TextBox_BasicAltitude)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Button_KMZ_R)
        Me.Controls.Add(Me.Button_KML_R)
        Me.Controls.Add(Me.Button_KMZ_G)
        Me.Controls.Add(Me.Button_KMZ)
        Me.Controls.Add(Me.Button_KML_G)
        Me.Controls.Add(Me.Button_TXT)
        Me.Controls.Add(Me.TextBox_LastFile)
        Me.Controls.Add(Me.TextBox_FirstFile)
        Me.Controls.Add(Me.Button_LOG)
        Me.Controls.Add(Me.Button_LastFile)
        Me.Controls.Add(Me.Button_FirstFile)
        Me.Controls.Add(Me.Button_KML)
        Me.Controls.Add(Me.TextBox_Data)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(482, 240)
        Me.MinimumSize = New System.Drawing.Size(482, 240)
        Me.Name = "GARVEVEL_APP"
        Me.Text = "RC_MODEL_HS_GPS_LOGGER   (Qualarix Fendato 2018 ©) "
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents TextBox_Data As System.Windows.Forms.TextBox
    Friend WithEvents Button_KML As System.Windows.Forms.Button
    Friend WithEvents Button_FirstFile As System.Windows.Forms.Button
    Friend WithEvents Button_LastFile As System.Windows.Forms.Button
    Friend WithEvents Button_LOG As System.Windows.Forms.Button
    Friend WithEvents TextBox_FirstFile As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_LastFile As System.Windows.Forms.TextBox
    Friend WithEvents Button_TXT As System.Windows.Forms.Button
    Friend WithEvents Button_KML_G As System.Windows.Forms.Button
    Friend WithEvents Button_KMZ As System.Windows.Forms.Button
    Friend WithEvents Button_KMZ_G As System.Windows.Forms.Button
    Friend WithEvents Button_KMZ_R As System.Windows.Forms.Button
    Friend WithEvents Button_KML_R As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBox_BasicAltitude As System.Windows.Forms.TextBox
    Friend WithEvents CheckBox_MA As System.Windows.Forms.CheckBox

End Class
