''' <summary>
''' Dialog for editing the saved database connection settings. On load it selects the access type
''' matching the saved setting, and later user changes to that combo are written straight into the
''' settings. OK validates the username and connection entries, saves the settings and marks the
''' dialog as not cancelled. Cancel reloads the settings instead.
''' </summary>
Public Class F_VerkDbLogin

    ''' <summary>
    ''' Set only during Load so that selecting the saved entry does not write it back through the
    ''' change handler.
    ''' </summary>
    Private pIsInitializing As Boolean = False
    ''' <summary>
    ''' Starts True and is cleared only by a successful OK, so any other way of closing reads as
    ''' cancelled.
    ''' </summary>
    Public DialogIsCancelled As Boolean = True

    Private Sub F_VerkDbLogin_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        pIsInitializing = True
        Dim zSetting_DBConn_DbAccessType_IsFound As Boolean = False
        For i As Integer = 0 To COMB_DBAccessType.Items.Count - 1
            If COMB_DBAccessType.Items(i).ToString = My.Settings.DBConn_DbAccessType Then
                COMB_DBAccessType.SelectedIndex = i
                zSetting_DBConn_DbAccessType_IsFound = True
                Exit For
            End If
        Next
        ' With no text match, the first entry is selected.
        If zSetting_DBConn_DbAccessType_IsFound = False Then COMB_DBAccessType.SelectedIndex = 0
        pIsInitializing = False
    End Sub

    Public ReadOnly Property DialogResultOK() As Boolean
        Get
            Dim zReturnValue As Boolean = True
            Dim zErrMsg As String = ""
            ' Both checks always run and their messages accumulate, so an empty username and an
            ' empty connection produce one message box listing both before "Abbruch".
            If zReturnValue = True AndAlso TXT_HMapVerkDB_UserName.Text.Length > 0 Then zReturnValue = True Else zReturnValue = False : zErrMsg = zErrMsg & "Kein Username angegeben" & vbCrLf
            If TXT_DBConnection.Text.Length = 0 Then zReturnValue = False : zErrMsg = zErrMsg & "Keine Datenbankverbindung angegeben"
            If zReturnValue = False Then MsgBox(zErrMsg & vbCrLf & "Abbruch", MsgBoxStyle.Critical)
            Return zReturnValue
        End Get
    End Property

    Private Sub CMD_Cancel_Click(sender As System.Object, e As System.EventArgs) Handles CMD_Cancel.Click
        DialogIsCancelled = True
        ' The bound fields wrote their edits into the settings already; they are undone here.
        My.Settings.Reload()
    End Sub

    Private Sub CMD_OK_Click(sender As Object, e As System.EventArgs) Handles CMD_OK.Click
        If DialogResultOK = True Then
            My.Settings.Save()
            DialogIsCancelled = False
        Else
            DialogIsCancelled = True : Exit Sub
        End If
    End Sub

    Private Sub COMB_DBAccessType_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles COMB_DBAccessType.SelectedIndexChanged
        If pIsInitializing = True Then Exit Sub
        My.Settings.DBConn_DbAccessType = COMB_DBAccessType.Text
    End Sub
End Class
