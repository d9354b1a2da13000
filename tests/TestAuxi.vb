''' <summary>What the tests share: a fresh experiment and the message boxes that the program shows.</summary>
Module TestAuxi

    Public ReadOnly Property Main As frmMain
        Get
            Return ExpSuite.My.MyProject.Forms.frmMain
        End Get
    End Property

    Public ReadOnly Property Settings As frmSettings
        Get
            Return ExpSuite.My.MyProject.Forms.frmSettings
        End Get
    End Property

    Public ReadOnly Property Exp As frmExp
        Get
            Return ExpSuite.My.MyProject.Forms.frmExp
        End Get
    End Property

    ''' <summary>The main window is open and the experiment is as Events.OnLoad defines it.</summary>
    Public Sub FreshExperiment()
        If Not Main.Visible Then Main.Show()
        ExpSuite.Events.OnLoad()
        INISettings.SetDefaults()
        glExpType = 0
        gStimOutput = STIM.GENMODE.genAcoustical
        gblnCancel = False
        For lSensor As Integer = 0 To 1
            gtsTrackerOffset(lSensor) = Nothing
            Tracker.SetOffset(lSensor, 0, 0, 0, 0, 0, 0)
        Next
        Application.DoEvents()
    End Sub

    ''' <summary>Writes the angles of sensor 0 (head) and 1 (hand) into the tracker's file;
    ''' Nothing leaves a sensor out.</summary>
    Public Sub SetTracker(ByVal szHead As String, Optional ByVal szHand As String = "0 0")
        IO.File.WriteAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tracker.txt"), If(szHead Is Nothing, "", "0 " & szHead & vbLf) & If(szHand Is Nothing, "", "1 " & szHand & vbLf))
    End Sub

    Public Sub PressKey(ByVal key As Keys)
        GetType(Form).GetMethod("OnKeyDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Exp, {New KeyEventArgs(key)})
    End Sub

    ''' <summary>A fresh data directory and a two-item list without precursor: ILD_T -10 and 10.</summary>
    Public Sub TwoItems()
        FreshExperiment()
        DataDirectory.Path(0) = IO.Path.Combine(IO.Path.GetTempPath(), "stim" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(DataDirectory.Path(0))
        gvarExp(1).varValue = {"-10", "10"}
        gvarExp(2).varValue = {"500"}
        gvarExp(5).varValue = {"1"}
        gvarExp(7).varValue = {"-1000"}
        gvarExp(11).varValue = {"1"}
        ExpSuite.Events.OnCreateItemList()
    End Sub

    ''' <summary>Runs act; each message box shown meanwhile is answered with szAnswer (or OK) and its
    ''' text returned.</summary>
    Public Function CatchMsgBoxes(ByVal act As Action, Optional ByVal szAnswer As String = "OK") As List(Of String)
        Dim lstTexts As New List(Of String)
        Dim tmr As New Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                     If Not frm.GetType().Name.Contains("MessageBox") OrElse Not frm.Visible Then Continue For
                                     lstTexts.Add(GetMessageText(frm))
                                     Dim btn As Button = AllControls(frm).OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = szAnswer)
                                     If btn Is Nothing Then btn = AllControls(frm).OfType(Of Button).First()
                                     btn.PerformClick()
                                 Next
                             End Sub
        tmr.Start()
        Try
            act()
        Finally
            tmr.Stop()
            tmr.Dispose()
        End Try
        Return lstTexts
    End Function

    Private Function AllControls(ByVal ctl As Control) As IEnumerable(Of Control)
        Return ctl.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>Runs act once frm is shown: for the modal dialogs that a command opens.</summary>
    Public Sub WhenShown(ByVal frm As Form, ByVal act As Action)
        Dim tmr As New Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 If Not frm.Visible Then Exit Sub
                                 tmr.Stop()
                                 act()
                             End Sub
        tmr.Start()
    End Sub

    ''' <summary>Title and text of Mono's message box, which keeps its text in a field.</summary>
    Private Function GetMessageText(ByVal frm As Form) As String
        Dim fld As Reflection.FieldInfo = frm.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Return frm.Text & ": " & If(fld Is Nothing, "", CStr(fld.GetValue(frm)))
    End Function

End Module
