<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The start job: the main window opens and Events.OnLoad defines the experiment.</summary>
Public Class TestStart

    <Fact>
    Public Sub MainWindowShowsTheExperimentOfEventsOnLoad()
        Dim frm As frmMain = Main
        frm.Show()
        Application.DoEvents()
        Assert.Equal({"Index", "CF_T", "ILD_T", "ITD_T", "Level_T", "Dur_T", "Type_T", "CF_P", "ILD_P", "ITD_P", "Level_P",
                      "Response Azimuth", "Response Time", "Gap_T_P", "Rep_number", "Repetitions", "Description"},
                     frm.dgvItemList.Columns.Cast(Of DataGridViewColumn).Select(Function(c) Split(c.HeaderText, " [")(0)).ToArray())
        Assert.Equal(gszExpTypeNames(0), "Contextual Localization")
        Assert.True(frm.lstResults.Items.Count >= 5)
        Assert.Equal("200", gconstExp(0).varValue)
        ' the settings callbacks are registered: opening the dialog runs EventsSettings.OnLoad
        Settings.Show()
        Application.DoEvents()
        Assert.False(Settings.txtCenterFreqL.Visible)
        Assert.Equal("PhDur not used", Settings.lblPhDur.Text)
        Settings.Close()
    End Sub

End Class
