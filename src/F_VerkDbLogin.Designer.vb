<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_VerkDbLogin
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.CMD_Cancel = New System.Windows.Forms.Button()
        Me.CMD_OK = New System.Windows.Forms.Button()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.COMB_DBAccessType = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TXT_HMapVerkDB_UserPwd = New System.Windows.Forms.TextBox()
        Me.TXT_DBConnection = New System.Windows.Forms.TextBox()
        Me.TXT_HMapVerkDB_UserName = New System.Windows.Forms.TextBox()
        Me.TTMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label16
        '
        Me.Label16.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.Location = New System.Drawing.Point(4, 2)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(85, 18)
        Me.Label16.TabIndex = 39
        Me.Label16.Text = "Benutzername:"
        Me.Label16.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(4, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 18)
        Me.Label1.TabIndex = 41
        Me.Label1.Text = "Kennwort:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(4, 67)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(85, 18)
        Me.Label2.TabIndex = 44
        Me.Label2.Text = "DBConnection:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CMD_Cancel
        '
        Me.CMD_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CMD_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CMD_Cancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_Cancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_Cancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CMD_Cancel.Location = New System.Drawing.Point(7, 93)
        Me.CMD_Cancel.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_Cancel.Name = "CMD_Cancel"
        Me.CMD_Cancel.Size = New System.Drawing.Size(141, 22)
        Me.CMD_Cancel.TabIndex = 49
        Me.CMD_Cancel.Text = "Abbruch"
        Me.CMD_Cancel.UseVisualStyleBackColor = True
        '
        'CMD_OK
        '
        Me.CMD_OK.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CMD_OK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_OK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_OK.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CMD_OK.Location = New System.Drawing.Point(150, 93)
        Me.CMD_OK.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_OK.Name = "CMD_OK"
        Me.CMD_OK.Size = New System.Drawing.Size(299, 22)
        Me.CMD_OK.TabIndex = 48
        Me.CMD_OK.Text = "OK"
        Me.CMD_OK.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.COMB_DBAccessType)
        Me.Panel2.Location = New System.Drawing.Point(95, 46)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(1, 3, 3, 3)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(354, 20)
        Me.Panel2.TabIndex = 50
        '
        'COMB_DBAccessType
        '
        Me.COMB_DBAccessType.Dock = System.Windows.Forms.DockStyle.Fill
        Me.COMB_DBAccessType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.COMB_DBAccessType.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.COMB_DBAccessType.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.COMB_DBAccessType.FormattingEnabled = True
        Me.COMB_DBAccessType.IntegralHeight = False
        Me.COMB_DBAccessType.ItemHeight = 13
        Me.COMB_DBAccessType.Items.AddRange(New Object() {"Oracle (dotNET Client)", "Oracle (dotNET Client) + SpatialExport", "OleDb", "OleDb + SpatialExport", "MS-SQL (dotNET Client)", "MS-SQL (dotNET Client) + SpatialExport"})
        Me.COMB_DBAccessType.Location = New System.Drawing.Point(0, 0)
        Me.COMB_DBAccessType.Margin = New System.Windows.Forms.Padding(0, 3, 3, 3)
        Me.COMB_DBAccessType.Name = "COMB_DBAccessType"
        Me.COMB_DBAccessType.Size = New System.Drawing.Size(352, 21)
        Me.COMB_DBAccessType.TabIndex = 0
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(4, 47)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(85, 18)
        Me.Label3.TabIndex = 51
        Me.Label3.Text = "DB-Zugriff:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TXT_HMapVerkDB_UserPwd
        '
        Me.TXT_HMapVerkDB_UserPwd.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_HMapVerkDB_UserPwd.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_HMapVerkDB_UserPwd.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "DBConn_UserPWD", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.TXT_HMapVerkDB_UserPwd.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TXT_HMapVerkDB_UserPwd.Location = New System.Drawing.Point(95, 24)
        Me.TXT_HMapVerkDB_UserPwd.Margin = New System.Windows.Forms.Padding(1)
        Me.TXT_HMapVerkDB_UserPwd.Name = "TXT_HMapVerkDB_UserPwd"
        Me.TXT_HMapVerkDB_UserPwd.Size = New System.Drawing.Size(354, 21)
        Me.TXT_HMapVerkDB_UserPwd.TabIndex = 42
        Me.TXT_HMapVerkDB_UserPwd.Text = My.MySettings.Default.DBConn_UserPWD
        Me.TXT_HMapVerkDB_UserPwd.UseSystemPasswordChar = True
        '
        'TXT_DBConnection
        '
        Me.TXT_DBConnection.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_DBConnection.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_DBConnection.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "DBConn_ConnectionStr", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.TXT_DBConnection.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TXT_DBConnection.Location = New System.Drawing.Point(95, 67)
        Me.TXT_DBConnection.Margin = New System.Windows.Forms.Padding(1)
        Me.TXT_DBConnection.Name = "TXT_DBConnection"
        Me.TXT_DBConnection.Size = New System.Drawing.Size(354, 21)
        Me.TXT_DBConnection.TabIndex = 45
        Me.TXT_DBConnection.Text = My.MySettings.Default.DBConn_ConnectionStr
        Me.TTMain.SetToolTip(Me.TXT_DBConnection, "Statt Loginname und Password ist hier" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "%USER%" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "%PWD%" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "einzutragen.")
        '
        'TXT_HMapVerkDB_UserName
        '
        Me.TXT_HMapVerkDB_UserName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_HMapVerkDB_UserName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_HMapVerkDB_UserName.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "DBConn_UserName", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.TXT_HMapVerkDB_UserName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TXT_HMapVerkDB_UserName.Location = New System.Drawing.Point(95, 2)
        Me.TXT_HMapVerkDB_UserName.Margin = New System.Windows.Forms.Padding(1)
        Me.TXT_HMapVerkDB_UserName.Name = "TXT_HMapVerkDB_UserName"
        Me.TXT_HMapVerkDB_UserName.Size = New System.Drawing.Size(354, 21)
        Me.TXT_HMapVerkDB_UserName.TabIndex = 40
        Me.TXT_HMapVerkDB_UserName.Text = My.MySettings.Default.DBConn_UserName
        '
        'F_VerkDbLogin
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(454, 121)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.TXT_HMapVerkDB_UserPwd)
        Me.Controls.Add(Me.CMD_Cancel)
        Me.Controls.Add(Me.CMD_OK)
        Me.Controls.Add(Me.TXT_DBConnection)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TXT_HMapVerkDB_UserName)
        Me.Controls.Add(Me.Label16)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MinimumSize = New System.Drawing.Size(310, 144)
        Me.Name = "F_VerkDbLogin"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Verkehr-DbLogin"
        Me.TopMost = True
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TXT_HMapVerkDB_UserName As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents TXT_HMapVerkDB_UserPwd As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TXT_DBConnection As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents CMD_Cancel As System.Windows.Forms.Button
    Friend WithEvents CMD_OK As System.Windows.Forms.Button
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents COMB_DBAccessType As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TTMain As System.Windows.Forms.ToolTip
End Class
