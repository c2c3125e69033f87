<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_VerkDbQuery
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.CMD_Login = New System.Windows.Forms.Button()
        Me.TXT_SqlStr = New System.Windows.Forms.TextBox()
        Me.PAN_DbContent = New System.Windows.Forms.Panel()
        Me.DGV_DbQueryResult = New System.Windows.Forms.DataGridView()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.CMD_SelectNone = New System.Windows.Forms.Button()
        Me.CMD_SelectAll = New System.Windows.Forms.Button()
        Me.Splitter1 = New System.Windows.Forms.Splitter()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.TXT_CommentChar = New System.Windows.Forms.TextBox()
        Me.CMD_regenSpatialDB = New System.Windows.Forms.Button()
        Me.LBL_LogInfo = New System.Windows.Forms.Label()
        Me.CMD_ZoomTo = New System.Windows.Forms.Button()
        Me.CHK_deleteExistingIDsBefore = New System.Windows.Forms.CheckBox()
        Me.CMD_toDWG_grey = New System.Windows.Forms.Button()
        Me.CMD_toDWG_color = New System.Windows.Forms.Button()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CMD_SqlStrRun = New System.Windows.Forms.Button()
        Me.PAN_DbContent.SuspendLayout()
        CType(Me.DGV_DbQueryResult, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel4.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'CMD_Login
        '
        Me.CMD_Login.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
        Me.CMD_Login.FlatAppearance.MouseDownBackColor = System.Drawing.Color.SteelBlue
        Me.CMD_Login.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SteelBlue
        Me.CMD_Login.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_Login.Location = New System.Drawing.Point(2, 2)
        Me.CMD_Login.Name = "CMD_Login"
        Me.CMD_Login.Size = New System.Drawing.Size(139, 23)
        Me.CMD_Login.TabIndex = 0
        Me.CMD_Login.Text = "Login"
        Me.CMD_Login.UseVisualStyleBackColor = True
        '
        'TXT_SqlStr
        '
        Me.TXT_SqlStr.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_SqlStr.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TXT_SqlStr.Location = New System.Drawing.Point(0, 19)
        Me.TXT_SqlStr.Multiline = True
        Me.TXT_SqlStr.Name = "TXT_SqlStr"
        Me.TXT_SqlStr.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TXT_SqlStr.Size = New System.Drawing.Size(542, 42)
        Me.TXT_SqlStr.TabIndex = 1
        '
        'PAN_DbContent
        '
        Me.PAN_DbContent.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PAN_DbContent.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PAN_DbContent.Controls.Add(Me.DGV_DbQueryResult)
        Me.PAN_DbContent.Controls.Add(Me.Panel4)
        Me.PAN_DbContent.Controls.Add(Me.Splitter1)
        Me.PAN_DbContent.Controls.Add(Me.Panel2)
        Me.PAN_DbContent.Controls.Add(Me.Panel3)
        Me.PAN_DbContent.Enabled = False
        Me.PAN_DbContent.Location = New System.Drawing.Point(2, 27)
        Me.PAN_DbContent.Name = "PAN_DbContent"
        Me.PAN_DbContent.Size = New System.Drawing.Size(594, 305)
        Me.PAN_DbContent.TabIndex = 2
        '
        'DGV_DbQueryResult
        '
        Me.DGV_DbQueryResult.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_DbQueryResult.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV_DbQueryResult.Location = New System.Drawing.Point(0, 65)
        Me.DGV_DbQueryResult.Name = "DGV_DbQueryResult"
        Me.DGV_DbQueryResult.Size = New System.Drawing.Size(570, 188)
        Me.DGV_DbQueryResult.TabIndex = 4
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.CMD_SelectNone)
        Me.Panel4.Controls.Add(Me.CMD_SelectAll)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel4.Location = New System.Drawing.Point(570, 65)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(22, 188)
        Me.Panel4.TabIndex = 6
        '
        'CMD_SelectNone
        '
        Me.CMD_SelectNone.Image = Global.TORTERIO.HMap.HMapVerkDB2.My.Resources.Resources.ChkBox_ChkOFF_16x16
        Me.CMD_SelectNone.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.CMD_SelectNone.Location = New System.Drawing.Point(1, 21)
        Me.CMD_SelectNone.Name = "CMD_SelectNone"
        Me.CMD_SelectNone.Size = New System.Drawing.Size(20, 21)
        Me.CMD_SelectNone.TabIndex = 1
        Me.CMD_SelectNone.UseVisualStyleBackColor = True
        '
        'CMD_SelectAll
        '
        Me.CMD_SelectAll.Image = Global.TORTERIO.HMap.HMapVerkDB2.My.Resources.Resources.ChkBox_ChkON_16x16
        Me.CMD_SelectAll.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.CMD_SelectAll.Location = New System.Drawing.Point(1, 1)
        Me.CMD_SelectAll.Name = "CMD_SelectAll"
        Me.CMD_SelectAll.Size = New System.Drawing.Size(20, 21)
        Me.CMD_SelectAll.TabIndex = 0
        Me.CMD_SelectAll.UseVisualStyleBackColor = True
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Splitter1.Location = New System.Drawing.Point(0, 61)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(592, 4)
        Me.Splitter1.TabIndex = 2
        Me.Splitter1.TabStop = False
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.TXT_CommentChar)
        Me.Panel2.Controls.Add(Me.CMD_regenSpatialDB)
        Me.Panel2.Controls.Add(Me.LBL_LogInfo)
        Me.Panel2.Controls.Add(Me.CMD_ZoomTo)
        Me.Panel2.Controls.Add(Me.CHK_deleteExistingIDsBefore)
        Me.Panel2.Controls.Add(Me.CMD_toDWG_grey)
        Me.Panel2.Controls.Add(Me.CMD_toDWG_color)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel2.Location = New System.Drawing.Point(0, 253)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(592, 50)
        Me.Panel2.TabIndex = 3
        '
        'TXT_CommentChar
        '
        Me.TXT_CommentChar.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_CommentChar.Location = New System.Drawing.Point(406, 5)
        Me.TXT_CommentChar.Name = "TXT_CommentChar"
        Me.TXT_CommentChar.Size = New System.Drawing.Size(34, 20)
        Me.TXT_CommentChar.TabIndex = 7
        '
        'CMD_regenSpatialDB
        '
        Me.CMD_regenSpatialDB.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
        Me.CMD_regenSpatialDB.FlatAppearance.MouseDownBackColor = System.Drawing.Color.SteelBlue
        Me.CMD_regenSpatialDB.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SteelBlue
        Me.CMD_regenSpatialDB.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_regenSpatialDB.Location = New System.Drawing.Point(304, 2)
        Me.CMD_regenSpatialDB.Name = "CMD_regenSpatialDB"
        Me.CMD_regenSpatialDB.Size = New System.Drawing.Size(100, 23)
        Me.CMD_regenSpatialDB.TabIndex = 6
        Me.CMD_regenSpatialDB.Text = "regenSpatialDB"
        Me.CMD_regenSpatialDB.UseVisualStyleBackColor = True
        '
        'LBL_LogInfo
        '
        Me.LBL_LogInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LBL_LogInfo.ForeColor = System.Drawing.Color.SteelBlue
        Me.LBL_LogInfo.Location = New System.Drawing.Point(307, 31)
        Me.LBL_LogInfo.Name = "LBL_LogInfo"
        Me.LBL_LogInfo.Size = New System.Drawing.Size(284, 13)
        Me.LBL_LogInfo.TabIndex = 5
        Me.LBL_LogInfo.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CMD_ZoomTo
        '
        Me.CMD_ZoomTo.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
        Me.CMD_ZoomTo.FlatAppearance.MouseDownBackColor = System.Drawing.Color.SteelBlue
        Me.CMD_ZoomTo.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SteelBlue
        Me.CMD_ZoomTo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_ZoomTo.Location = New System.Drawing.Point(203, 2)
        Me.CMD_ZoomTo.Name = "CMD_ZoomTo"
        Me.CMD_ZoomTo.Size = New System.Drawing.Size(100, 23)
        Me.CMD_ZoomTo.TabIndex = 4
        Me.CMD_ZoomTo.Text = "Zoom to"
        Me.CMD_ZoomTo.UseVisualStyleBackColor = True
        '
        'CHK_deleteExistingIDsBefore
        '
        Me.CHK_deleteExistingIDsBefore.AutoSize = True
        Me.CHK_deleteExistingIDsBefore.Location = New System.Drawing.Point(2, 30)
        Me.CHK_deleteExistingIDsBefore.Name = "CHK_deleteExistingIDsBefore"
        Me.CHK_deleteExistingIDsBefore.Size = New System.Drawing.Size(301, 17)
        Me.CHK_deleteExistingIDsBefore.TabIndex = 3
        Me.CHK_deleteExistingIDsBefore.Text = "existierende ID's in DWG suchen und löschen vor Abfrage"
        Me.CHK_deleteExistingIDsBefore.UseVisualStyleBackColor = True
        '
        'CMD_toDWG_grey
        '
        Me.CMD_toDWG_grey.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
        Me.CMD_toDWG_grey.FlatAppearance.MouseDownBackColor = System.Drawing.Color.SteelBlue
        Me.CMD_toDWG_grey.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SteelBlue
        Me.CMD_toDWG_grey.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_toDWG_grey.Location = New System.Drawing.Point(102, 2)
        Me.CMD_toDWG_grey.Name = "CMD_toDWG_grey"
        Me.CMD_toDWG_grey.Size = New System.Drawing.Size(100, 23)
        Me.CMD_toDWG_grey.TabIndex = 2
        Me.CMD_toDWG_grey.Text = "to DWG (grey)"
        Me.CMD_toDWG_grey.UseVisualStyleBackColor = True
        '
        'CMD_toDWG_color
        '
        Me.CMD_toDWG_color.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
        Me.CMD_toDWG_color.FlatAppearance.MouseDownBackColor = System.Drawing.Color.SteelBlue
        Me.CMD_toDWG_color.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SteelBlue
        Me.CMD_toDWG_color.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_toDWG_color.Location = New System.Drawing.Point(1, 2)
        Me.CMD_toDWG_color.Name = "CMD_toDWG_color"
        Me.CMD_toDWG_color.Size = New System.Drawing.Size(100, 23)
        Me.CMD_toDWG_color.TabIndex = 1
        Me.CMD_toDWG_color.Text = "to DWG (color)"
        Me.CMD_toDWG_color.UseVisualStyleBackColor = True
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.TXT_SqlStr)
        Me.Panel3.Controls.Add(Me.Panel1)
        Me.Panel3.Controls.Add(Me.CMD_SqlStrRun)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel3.Location = New System.Drawing.Point(0, 0)
        Me.Panel3.MinimumSize = New System.Drawing.Size(300, 60)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(592, 61)
        Me.Panel3.TabIndex = 5
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(542, 19)
        Me.Panel1.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(-1, 3)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(82, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "SQL Statement:"
        '
        'CMD_SqlStrRun
        '
        Me.CMD_SqlStrRun.Dock = System.Windows.Forms.DockStyle.Right
        Me.CMD_SqlStrRun.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
        Me.CMD_SqlStrRun.FlatAppearance.MouseDownBackColor = System.Drawing.Color.SteelBlue
        Me.CMD_SqlStrRun.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SteelBlue
        Me.CMD_SqlStrRun.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_SqlStrRun.Location = New System.Drawing.Point(542, 0)
        Me.CMD_SqlStrRun.Name = "CMD_SqlStrRun"
        Me.CMD_SqlStrRun.Size = New System.Drawing.Size(50, 61)
        Me.CMD_SqlStrRun.TabIndex = 3
        Me.CMD_SqlStrRun.Text = "RUN" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "SQL"
        Me.CMD_SqlStrRun.UseVisualStyleBackColor = True
        '
        'F_VerkDbQuery
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(598, 332)
        Me.Controls.Add(Me.PAN_DbContent)
        Me.Controls.Add(Me.CMD_Login)
        Me.MinimumSize = New System.Drawing.Size(549, 297)
        Me.Name = "F_VerkDbQuery"
        Me.Text = "HMap - VerkDbQuery"
        Me.PAN_DbContent.ResumeLayout(False)
        CType(Me.DGV_DbQueryResult, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel4.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents CMD_Login As Button
    Friend WithEvents TXT_SqlStr As TextBox
    Friend WithEvents PAN_DbContent As Panel
    Friend WithEvents DGV_DbQueryResult As DataGridView
    Friend WithEvents Panel2 As Panel
    Friend WithEvents CMD_toDWG_grey As Button
    Friend WithEvents CMD_toDWG_color As Button
    Friend WithEvents Splitter1 As Splitter
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents Panel3 As Panel
    Friend WithEvents CMD_SqlStrRun As Button
    Friend WithEvents CHK_deleteExistingIDsBefore As CheckBox
    Friend WithEvents Panel4 As Panel
    Friend WithEvents CMD_SelectAll As Button
    Friend WithEvents CMD_SelectNone As Button
    Friend WithEvents CMD_ZoomTo As Button
    Friend WithEvents LBL_LogInfo As Label
    Friend WithEvents CMD_regenSpatialDB As Button
    Friend WithEvents TXT_CommentChar As TextBox
End Class
