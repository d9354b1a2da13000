''' <summary>The settings dialog, opened from the main window, with EventsSettings' hooks.</summary>
Public Class TestSettings

    <Fact>
    Public Sub OKAppliesValuesOutputAndDataDirectoryAndRunsOnSet()
        Dim szDir As String = IO.Path.GetTempPath()
        FreshExperiment()
        WhenShown(Settings, Sub()
                                ' The second cell of a variable row takes a list of values
                                ' separated by semicolons; after OK, gvarExp(0).varValue holds it
                                ' split into the two strings "500" and "1000".
                                Settings.dgvVariables.Rows(0).Cells(1).Value = "500; 1000"
                                Settings.txtDataDir.Text = szDir
                                ' SelectedIndex is set to a STIM.GENMODE value, so the combo's
                                ' item order follows the enumeration. Changing it here, before the
                                ' next line, is what gives row 2 its Azimuth definition.
                                Settings.cmbOutput.SelectedIndex = STIM.GENMODE.genAcousticalUnity
                                ' EventsSettings.OnOutputDeviceChange gave variable 2 its own definition
                                Assert.Equal("Azimuth", Settings.dgvVariables.Rows(2).Cells(0).Value)
                                ' The Azimuth variable gets a value before OK is pressed.
                                Settings.dgvVariables.Rows(2).Cells(1).Value = "0"
                                Settings.btnOK.PerformClick()
                            End Sub)
        ' The callback handed to WhenShown is set up first; only this click opens the dialog and
        ' lets it run, so the asserts after it see the values applied by OK.
        Main.mnuSettings.PerformClick()
        Assert.Equal({"500", "1000"}, gvarExp(0).varValue)
        Assert.Equal(STIM.GENMODE.genAcousticalUnity, gStimOutput)
        Assert.Equal(szDir, DataDirectory.Path(0))
        ' EventsSettings.OnSet rebuilt the columns for the new output
        Assert.True(ItemList.ColIndex("El L") >= 0)
        ' A second round switches back to acoustical output. The "Actual ILD" column shows that
        ' OnSet rebuilds the columns on every output change.
        WhenShown(Settings, Sub()
                                Settings.cmbOutput.SelectedIndex = STIM.GENMODE.genAcoustical
                                Settings.btnOK.PerformClick()
                            End Sub)
        Main.mnuSettings.PerformClick()
        Assert.Equal(STIM.GENMODE.genAcoustical, gStimOutput)
        Assert.True(ItemList.ColIndex("Actual ILD") >= 0)
    End Sub

    <Fact>
    Public Sub ElectricalOutputReadsTheParameterFileOfConstant9()
        Dim szFile As String = IO.Path.GetTempFileName()
        ' A header line and two electrode lines. The spaces around 100 are trimmed when it is
        ' read. The second line has no MCL, so that entry reads back as an empty string.
        IO.File.WriteAllText(szFile, "El,THR,MCL" & vbLf & "1, 100 ,200" & vbLf & "2,110" & vbLf)
        FreshExperiment()
        WhenShown(Settings, Sub()
                                Settings.cmbOutput.SelectedIndex = STIM.GENMODE.genElectricalRIB2
                                ' Constant row 9 holds the path of the parameter file that is read
                                ' for the electrical output.
                                Settings.dgvConstants.Rows(9).Cells(1).Value = szFile
                                Settings.dgvVariables.Rows(2).Cells(1).Value = "0"
                                Settings.btnOK.PerformClick()
                            End Sub)
        Main.mnuSettings.PerformClick()
        Assert.Equal("ILD Parameter file imported: " & szFile, Main.lblStatus.Text)
        Assert.Equal({"100", "200", ""}, {EventsSettings.szCLMParameters(1, 1), EventsSettings.szCLMParameters(1, 2), EventsSettings.szCLMParameters(2, 2)})
        IO.File.WriteAllText(szFile, "")
        ' With the file emptied, calling OnSet directly raises exactly one message box, and it
        ' names the file as empty.
        Assert.Contains("is empty", CatchMsgBoxes(Sub() EventsSettings.OnSet()).Single())
        WhenShown(Settings, Sub()
                                ' Before the test ends, the output is returned to acoustical.
                                Settings.cmbOutput.SelectedIndex = STIM.GENMODE.genAcoustical
                                Settings.btnOK.PerformClick()
                            End Sub)
        Main.mnuSettings.PerformClick()
    End Sub

    <Fact>
    Public Sub CancelLeavesTheSettingsAsTheyWere()
        FreshExperiment()
        WhenShown(Settings, Sub()
                                Settings.dgvConstants.Rows(0).Cells(1).Value = "300"
                                Settings.cmbOutput.SelectedIndex = STIM.GENMODE.genElectricalRIB2
                                ' Cancel discards both edits. The constant keeps its name Dur_P
                                ' and its value "200", and the output stays at genAcoustical.
                                Settings.btnCancel.PerformClick()
                            End Sub)
        Main.mnuSettings.PerformClick()
        Assert.Equal("200", gconstExp(0).varValue)
        Assert.Equal("Dur_P", gconstExp(0).szName)
        Assert.Equal(STIM.GENMODE.genAcoustical, gStimOutput)
    End Sub

    <Fact>
    Public Sub AValueAgainstItsFlagsIsNamedAndNothingChanges()
        Dim lstBoxes As List(Of String) = Nothing
        FreshExperiment()
        WhenShown(Settings, Sub()
                                ' The 3 in "-30;3" breaks Level_T's maximum of 0. The message
                                ' boxes raised by OK are collected, and Cancel then closes the
                                ' dialog.
                                Settings.dgvVariables.Rows(3).Cells(1).Value = "-30;3"
                                lstBoxes = CatchMsgBoxes(Sub() Settings.btnOK.PerformClick())
                                Settings.btnCancel.PerformClick()
                            End Sub)
        Main.mnuSettings.PerformClick()
        Assert.Contains("Variable Level_T: 3 is above the maximum 0.", lstBoxes.Single())
        ' The rejected list is not applied: Level_T keeps its single value "-30".
        Assert.Equal({"-30"}, gvarExp(3).varValue)
    End Sub

    <Fact>
    Public Sub FlagChecks()
        ' CheckValue takes a name, a value, flags, a minimum and a maximum, and returns "" when
        ' the value passes. With no flags set, nothing is checked.
        Assert.Equal("", CheckValue("x", "abc", 0, 0, 0))
        Assert.Contains("not a number", CheckValue("x", "abc", VariableFlags.vfNumeric, 0, 0))
        Assert.Contains("not an integer", CheckValue("x", "1.5", VariableFlags.vfInteger, 0, 0))
        Assert.Equal("", CheckValue("x", "1.5", VariableFlags.vfNumeric, 0, 0))
        Assert.Contains("must not be negative", CheckValue("x", "-1", VariableFlags.vfNumeric, 0, 0))
        Assert.Equal("", CheckValue("x", "-1", VariableFlags.vfNumeric Or VariableFlags.vfNegative, 0, 0))
        Assert.Contains("below the minimum 1", CheckValue("x", "0.5", VariableFlags.vfNumeric Or VariableFlags.vfMin, 1, 0))
        Assert.Contains("above the maximum 0", CheckValue("x", "3", VariableFlags.vfNumeric Or VariableFlags.vfMax Or VariableFlags.vfNegative, 0, 0))
        ' vfDisabled turns off the checks that the other flags would make.
        Assert.Equal("", CheckValue("x", "abc", VariableFlags.vfNumeric Or VariableFlags.vfDisabled, 0, 0))
        ' An empty value passes even with vfNumeric set.
        Assert.Equal("", CheckValue("x", "", VariableFlags.vfNumeric, 0, 0))
    End Sub

    <Fact>
    Public Sub ValueListsAreSeparatedBySemicolons()
        ' SplitList trims each entry and gives Nothing for a blank string. JoinList gives "" for
        ' Nothing.
        Assert.Equal({"-10", "10"}, SplitList(" -10 ;10"))
        Assert.Null(SplitList(" "))
        Assert.Equal("a;b", JoinList({"a", "b"}))
        Assert.Equal("", JoinList(Nothing))
    End Sub

End Class
