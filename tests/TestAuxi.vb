''' <summary>What the tests share: a fresh experiment and the message boxes that the program shows.</summary>
Module TestAuxi

    ''' <summary>The main window is open and the experiment is as Events.OnLoad defines it.</summary>
    Public Sub FreshExperiment()
        Dim frm As frmMain = ExpSuite.My.MyProject.Forms.frmMain
        If Not frm.Visible Then frm.Show()
        ExpSuite.Events.OnLoad()
        INISettings.SetDefaults()
        glExpType = 0
        gStimOutput = STIM.GENMODE.genAcoustical
        gblnCancel = False
        Application.DoEvents()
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
