''' <summary>
''' Answers the module's modal dialogs as a user would: a timer on the test thread ticks inside
''' each modal loop, records and closes message boxes, and runs the steps queued for a form by
''' its type name, one step a tick.
''' </summary>
Friend Class FormDriver
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly pSteps As New Dictionary(Of String, Queue(Of Action(Of Form)))
    Private WithEvents pTimer As New Timer With {.Interval = 40}
    Private ReadOnly pBusy As New HashSet(Of Form)
    Private ReadOnly pIdleSince As New Dictionary(Of Form, Date)

    Public Sub New()
        pTimer.Start()
    End Sub

    ''' <summary>
    ''' Queues steps for the next forms of this type; a step's form stays open unless a step
    ''' closes it.
    ''' </summary>
    Public Sub Answer(ByVal FormTypeName As String, ParamArray Steps() As Action(Of Form))
        If Not pSteps.ContainsKey(FormTypeName) Then pSteps(FormTypeName) = New Queue(Of Action(Of Form))
        For Each aStep In Steps
            pSteps(FormTypeName).Enqueue(aStep)
        Next
    End Sub

    Public Function Pending(ByVal FormTypeName As String) As Integer
        Return If(pSteps.ContainsKey(FormTypeName), pSteps(FormTypeName).Count, 0)
    End Function

    Private Sub pTimer_Tick(sender As Object, e As EventArgs) Handles pTimer.Tick
        For Each aForm As Form In Application.OpenForms.Cast(Of Form).ToList
            Dim TextField = aForm.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If TextField IsNot Nothing Then
                Messages.Add(CStr(TextField.GetValue(aForm)))
                aForm.Close()
            End If
        Next
        ' The topmost open form of a queued type takes its next step. The step runs posted, not
        ' inside this tick, so that the timer goes on ticking in dialogs the step opens.
        For Each aForm As Form In Application.OpenForms.Cast(Of Form).Reverse.ToList
            If pBusy.Contains(aForm) Then Exit For
            If aForm.Visible AndAlso pSteps.ContainsKey(aForm.GetType.Name) AndAlso pSteps(aForm.GetType.Name).Count > 0 Then
                Dim StepForm As Form = aForm
                Dim NextStep As Action(Of Form) = pSteps(aForm.GetType.Name).Dequeue()
                pBusy.Add(StepForm)
                StepForm.BeginInvoke(Sub()
                                         Try
                                             NextStep(StepForm)
                                         Finally
                                             pBusy.Remove(StepForm)
                                         End Try
                                     End Sub)
                Exit For
            End If
        Next
        ' A dialog left without steps is closed after a while, so that a test fails instead of
        ' waiting forever.
        For Each aForm As Form In Application.OpenForms.Cast(Of Form).ToList
            If aForm.Visible AndAlso Not pBusy.Contains(aForm) AndAlso Pending(aForm.GetType.Name) = 0 Then
                If Not pIdleSince.ContainsKey(aForm) Then pIdleSince(aForm) = Now
                If Now - pIdleSince(aForm) > TimeSpan.FromSeconds(5) Then
                    Messages.Add("unanswered " & aForm.GetType.Name)
                    aForm.Close()
                End If
            Else
                pIdleSince.Remove(aForm)
            End If
        Next
    End Sub

    Public Shared Function Ctl(Of T As Control)(ByVal aForm As Form, ByVal Name As String) As T
        Return DirectCast(aForm.Controls.Find(Name, True)(0), T)
    End Function

    Public Shared Sub Click(ByVal aForm As Form, ByVal ButtonName As String)
        Ctl(Of Button)(aForm, ButtonName).PerformClick()
    End Sub

    ''' <summary>
    ''' Steps that fill the login dialog and press OK.
    ''' </summary>
    Public Shared Function Login(ByVal AccessType As String, ByVal ConnStr As String, ByVal User As String, ByVal Pwd As String) As Action(Of Form)
        Return Sub(f)
                   ' Unselected first, so that the change event stores the type even when it
                   ' is the item already shown.
                   Ctl(Of ComboBox)(f, "COMB_DBAccessType").SelectedIndex = -1
                   Ctl(Of ComboBox)(f, "COMB_DBAccessType").SelectedItem = AccessType
                   Ctl(Of TextBox)(f, "TXT_DBConnection").Text = ConnStr
                   Ctl(Of TextBox)(f, "TXT_HMapVerkDB_UserName").Text = User
                   Ctl(Of TextBox)(f, "TXT_HMapVerkDB_UserPwd").Text = Pwd
                   Click(f, "CMD_OK")
               End Sub
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        pTimer.Stop()
        pTimer.Dispose()
    End Sub
End Class
