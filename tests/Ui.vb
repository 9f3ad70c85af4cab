' Runs frmMain for the tests as the program starts it, on one UI thread, beside an in-process board
' stand-in on the board end of the link (WUXGASW_BOARD). The form's modal boxes get Answer: a
' message box's text is kept in Messages, and OK to the file dialog opens the file name set on it.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Ui

    Public Device As Stubs.Board
    Public Messages As New List(Of String)
    Public Answer As DialogResult = DialogResult.OK
    Public Form As frmMain
    Private ReadOnly Pending As New Queue(Of Action)
    Private ReadOnly Started As New Threading.ManualResetEvent(False)

    ''' <summary>
    ''' A new frmMain, shown, as a new run of the program: the one before it is disposed and its
    ''' port closed (Mono's Dispose leaves it open).
    ''' </summary>
    Public Function Start() As frmMain
        If Device Is Nothing Then
            Device = New Stubs.Board(Environment.GetEnvironmentVariable("WUXGASW_BOARD"))
            Dim BoardThread As New Threading.Thread(AddressOf Device.Run)
            BoardThread.IsBackground = True
            BoardThread.Start()
            Dim UiThread As New Threading.Thread(AddressOf RunUi)
            UiThread.IsBackground = True
            UiThread.SetApartmentState(Threading.ApartmentState.STA)
            UiThread.Start()
            Started.WaitOne()
        End If
        Device.Silent = False
        Answer = DialogResult.OK
        Messages.Clear()
        Run(Sub()
                If Form IsNot Nothing Then
                    Form.SerialPort1.Close()
                    Form.Dispose()
                End If
                Form = New frmMain()
                Form.Show()
            End Sub)
        Return Form
    End Function

    ''' <summary>
    ''' Start, then the port chosen as the user chooses it.
    ''' </summary>
    Public Function StartOnPort() As frmMain
        Start()
        Run(Sub() Form.cmbPort.SelectedItem = "/dev/ttyUSB0")
        Return Form
    End Function

    ''' <summary>
    ''' Runs the action on the UI thread from the top of its message loop, and waits for it.
    ''' </summary>
    Public Sub Run(ByVal Action As Action)
        Dim Done As New Threading.ManualResetEvent(False)
        Dim Failure As Exception = Nothing
        SyncLock Pending
            Pending.Enqueue(Sub()
                                Try
                                    Action()
                                Catch ex As Exception
                                    Failure = ex
                                End Try
                                Done.Set()
                            End Sub)
        End SyncLock
        Done.WaitOne()
        If Failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Failure).Throw()
    End Sub

    Public Sub Click(ByVal Button As Button)
        Run(Sub() Button.PerformClick())
    End Sub

    Private Sub RunUi()
        Dim Driver As New Timer()
        Driver.Interval = 10
        AddHandler Driver.Tick, AddressOf RunPending
        Driver.Start()
        Dim Answerer As New Timer()
        Answerer.Interval = 100
        AddHandler Answerer.Tick, AddressOf AnswerDialogs
        Answerer.Start()
        Started.Set()
        Application.Run()
    End Sub

    ''' <summary>
    ''' An action is run only from the top of the loop: run inside the Tick of the form's tmr100ms
    ''' (which calls DoEvents), it would hold that timer, which Mono does not fire again while its
    ''' Tick runs, and with it the program's reply timeouts.
    ''' </summary>
    Private Sub RunPending(ByVal sender As Object, ByVal e As EventArgs)
        If New Diagnostics.StackTrace().GetFrames().Count(Function(f) f.GetMethod().Name = "FireTick") > 1 Then Return
        Dim Action As Action = Nothing
        SyncLock Pending
            If Pending.Count > 0 Then Action = Pending.Dequeue()
        End SyncLock
        If Action IsNot Nothing Then Action()
    End Sub

    Private Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each Dialog As Form In Application.OpenForms.Cast(Of Form).ToList()
            If TypeOf Dialog Is frmMain Then Continue For
            Dim Text = Dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If Text IsNot Nothing Then Messages.Add(Text.GetValue(Dialog))
            If Text Is Nothing And Answer = DialogResult.OK Then
                'the file dialog: the name the test set is typed in, then Open clicked
                Dim Field = Function(Name As String) GetType(FileDialog).GetField(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Form.OpenFileDialog1)
                CType(Field("fileNameComboBox"), ComboBox).Text = Form.OpenFileDialog1.FileName
                CType(Field("openSaveButton"), Button).PerformClick()
            Else
                Dialog.DialogResult = Answer
            End If
        Next
    End Sub

End Module
