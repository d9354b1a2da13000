''' <summary>
''' Turns the finished items of the current ItemList into summaries and plots, and also runs two
''' interactive tracker routines. Execute maps a menu index to one routine, and several routines
''' then branch on INISettings.glExpType to pick which item columns to read: TARGET AZIMUTH, ILD
''' AZIMUTH, or the ITD/ILD TARGET AZIMUTH pair. Summaries go to message boxes or a frmResult list.
''' Plots are sent as command strings through STIM.Matlab and run only while gblnOutputStable is
''' set. The Item structure is the shared accumulator: items are grouped by a key (inconsistency,
''' ILD or target azimuth), SortArray orders the groups, and means, standard deviations or RMS
''' values are then computed per group. The tracker routines drive frmExp and ViWo, poll sensors
''' until a response arrives, and undo their settings through a shared done label on every exit
''' path.
''' </summary>
Module Result

  'valid range for show RMS error and plot RMS error in experiments with variable ITD and ILD (NH)
  Private mlRange As Double = 45

  'item for collection of data
  Private Structure Item
    ''' <summary>
    ''' In a freshly ReDim'd Items array every unused slot has lNr = 0, so the group searches test
    ''' lNr &gt; 0 to skip empty slots. While entries are being added, lNr equals the next free
    ''' index in the group's array.
    ''' </summary>
    Dim lNr As Integer  'Number of subitems
    ''' <summary>
    ''' Grouping key in ShowResults, read with Val from ILD_T. It is also the sort key SortArray
    ''' uses when glExpType is 5.
    ''' </summary>
    Dim ILD As Double
    ''' <summary>
    ''' Grows by one element per response in the group, so its length matches lNr.
    ''' </summary>
    Dim ResponseAzi() As Double  'Array for collecting the repsonse azimuths
    ''' <summary>
    ''' Signed error per item in PlotBias for glExpType 0 and 6: response azimuth minus target
    ''' azimuth. For example, target 20 and response 26 gives 6.
    ''' </summary>
    Dim bias() As Double
    ''' <summary>
    ''' Set together with biasILD, and the sign depends on which target is larger. With ITD target
    ''' 30, ILD target 10 and response 20, both values are 10. With response 35, biasITD is -5 and
    ''' biasILD is 25.
    ''' </summary>
    Dim biasITD() As Double
    Dim biasILD() As Double
    ''' <summary>
    ''' Absolute difference between the two target azimuths and the grouping key in PlotBias. For
    ''' example, targets 30 and 10 give 20, so every item with a 20° spread lands in one group.
    ''' </summary>
    Dim incon As Double
    Dim sStd() As Double
    ''' <summary>
    ''' Grouping key in PlotRMSError, and the sort key SortArray uses for every glExpType except 5.
    ''' </summary>
    Dim TargetAzi As Double
    ''' <summary>
    ''' While items are accumulated, this holds the sum of squared errors, not a root mean square.
    ''' The square root of RMS / lNr is taken only when the plot strings are built.
    ''' </summary>
    Dim RMS As Double
  End Structure

  ''' <summary>
  ''' Runs one result or tracker action chosen by lIndex, which is passed ByRef but never changed.
  ''' Indices 8 and 9 pick a different routine depending on glExpType. An index outside 0–10 does
  ''' nothing.
  ''' </summary>
  Public Sub Execute(ByRef lIndex As Integer)

    Select Case lIndex
      Case 0 'TradingRatioConstITD
        PlotTradingRatioConstITD()
      Case 1 'TradingRatioConstILD
        PlotTradingRatioConstILD()
      Case 2
        PlotResponseAzimuths()
      Case 3 'Touch Pointer to close plots
        STIM.Matlab("close all;")
      Case 4 'set offsets
        SetTrackerOffsets()
      Case 5 'test tracker
        TrackerTest()
      Case 6 'test warning tone for being 'out of reference'
        Dim lvolume As Double
        Dim s As String = Nothing

        'check if connected and Outputstable
        If gblnOutputStable = False Then
          ' Setting s here makes the playback block below be skipped, so the error box reports the
          ' missing connection.
          s = "Not connected to output!"
        End If
        'make sure that s = ""
        If s = "" Then
          ' Uses the smaller of experiment constants 11 and 12, and falls back to the larger when
          ' the smaller is 0. For example, 0 and 60 give 60, and 40 and 60 give 40.
          lvolume = Math.Min(Val(INISettings.gconstExp(11).varValue), Val(INISettings.gconstExp(12).varValue))
          If lvolume = 0 Then
            lvolume = Math.Max(Val(INISettings.gconstExp(11).varValue), Val(INISettings.gconstExp(12).varValue))
          End If

          ' The file name includes the sampling rate, so 48000 gives "outsidereference48000.wav".
          ' CInt rounds the volume to a whole number. An empty return counts as success and leaves
          ' the Select without showing the error box.
          s = Events.PlayAcousticFeedback("outsidereference" & Proc.TStr(INISettings.glSamplingRate) & ".wav", CInt(lvolume))
          If s = "" Then Exit Select
        End If

        ' Reached both when the output is not connected and when playback returned error text.
        MsgBox("Error when stimulating outsidereference" & Proc.TStr(INISettings.glSamplingRate) & ".wav: " & s, MsgBoxStyle.Critical, "Test warning tone for 'out of reference'")

      Case 7
        ShowRMSError()
      Case 8
        ' Experiment types 0 and 6 get the bias summary, type 5 gets the ILD result table, and
        ' every other type gets the RMS plot.
        Select Case INISettings.glExpType
          Case 0, 6
            ShowBias()
          Case 5
            ShowResults()
          Case Else
            PlotRMSError()
        End Select
      Case 9
        ' Types 0 and 6 plot bias per inconsistency group; every other type shows the two-target
        ' bias summary.
        Select Case INISettings.glExpType
          Case 0, 6
            PlotBias()
          Case Else
            ShowBias()
        End Select
      Case 10
        PlotBias()
    End Select

  End Sub

  ''' <summary>
  ''' Records up to nine positions of sensor 0, one per response click, and lists them at the end.
  ''' Nothing is written to the tracker offsets or to the INI settings.
  ''' </summary>
  Public Sub TrackerTest()

    Dim s As String = ""
    Dim sPosition As String = ""
    Dim lTime As Long
    Dim sensor As Tracker.TrackerSensor
    Dim lRet, l As Integer
    Dim buttons(0) As Integer
    Dim sOSD As String

    Dim lExpError As Boolean

    lExpError = False

    ' Uses the same frmExp setup as SetTrackerOffsets. The one-element buttons array is reused,
    ' first for a response button number and then for the F3 key code.
    frmExp.Init(3, 1, 1, frmExp.EXPFLAGS.expfNone)
    buttons(0) = 6
    frmExp.SetResponseButtons(buttons, Keys.None, 2)
    buttons(0) = Keys.F3
    frmExp.SetResponseKeys(buttons, Keys.F3, Keys.F3)
    frmExp.InExperiment = True
    frmExp.SetSize(INISettings.grectExp.Left, INISettings.grectExp.Width, INISettings.grectExp.Top, INISettings.grectExp.Height)
    frmExp.SetProgress(0, "")
    frmExp.ShowBlankScreen(False)
    frmExp.ShowStartScreen()
    frmExp.Show()

    'send tracker data to viwo
    SendTrackerDataToViWo(True)
    ' Hides the hand pointer for the whole test; the done path does not show it again.
    HandPointer.Hide()

    ' Nine positions are recorded one response each. gblnCancel or Abort ends the test early, and
    ' the positions recorded so far are still shown at done.
    For l = 1 To 9

      frmExp.EnableResponse(True)
      ' Reset on every position so that a response from the previous position cannot end the new
      ' polling loop.
      lRet = -1
      WaitHP(lTime, 0)

      'make sure tracker generates a value.
      Do
        Application.DoEvents()
        ' GetCurrentValues fills sensor and returns error text, or an empty string on success. Any
        ' tracker failure ends the whole test through exit_err, which shows the positions recorded
        ' so far.
        s = Tracker.GetCurrentValues(200, 0, sensor)
        If Len(s) > 0 Then
          s = "Tracker problem (sensor 0): " & s
          GoTo exit_err
        End If

        ' DoEvents and the tracker call can let gblnCancel be set, so it is checked before the OSD
        ' is updated and a response is read.
        If gblnCancel Or lRet = frmExp.RESP_ABORT Then GoTo exit_cancel
        sOSD = "Click to record position " & Proc.TStr(l) & "/9" & vbCrLf & "Azi: " & Proc.TStr(Math.Round(sensor.sngA, 1)) & vbCrLf & "Ele: " & Proc.TStr(Math.Round(sensor.sngE, 1))
        OSDText(sOSD)
        ' The loop ends on NEXT, PREV or ABORT. PREV therefore records the position just like
        ' NEXT.
        frmExp.GetResponse(lRet, Date.MinValue)
        WaitHP(lTime, 50)
      Loop Until lRet = frmExp.RESP_NEXT Or lRet = frmExp.RESP_ABORT Or lRet = frmExp.RESP_PREV Or gblnCancel

      If gblnCancel Or lRet = frmExp.RESP_ABORT Then GoTo exit_cancel

      ' Uses the sensor values from the last poll before the click, rounded to two decimals. The
      ' OSD shows only one decimal.
      sPosition &= vbCrLf & "#" & l & ":" & _
       vbCrLf & "  x: " & Proc.TStr(Math.Round(sensor.sngX, 2)) & _
        vbTab & "  y: " & Proc.TStr(Math.Round(sensor.sngY, 2)) & _
        vbTab & "  z: " & Proc.TStr(Math.Round(sensor.sngZ, 2)) & vbCrLf & _
      "  A: " & Proc.TStr(Math.Round(sensor.sngA, 2)) & _
        vbTab & "  E: " & Proc.TStr(Math.Round(sensor.sngE, 2)) & vbCrLf

      sOSD = "Recorded position " & Proc.TStr(l) & "/9" & vbCrLf & "Azi: " & Proc.TStr(Math.Round(sensor.sngA, 1)) & vbCrLf & "Ele: " & Proc.TStr(Math.Round(sensor.sngE, 1))
      OSDText(sOSD)

      Application.DoEvents()
      If gblnCancel Or lRet = frmExp.RESP_ABORT Then GoTo exit_cancel

      ' Keeps the "Recorded" message on screen before polling for the next position, and checks
      ' for a cancel once more after the pause.
      WaitHP(lTime, 600)
      If gblnCancel Or lRet = frmExp.RESP_ABORT Then GoTo exit_cancel

    Next l

    sOSD = "Done!"
    OSDText(sOSD)
    Application.DoEvents()
    frmMain.SetStatus("Tracker positions recorded")

' Reached after all nine positions and also from the cancel and error labels, so the form is
' always hidden and tracker forwarding switched off.
done:
    frmExp.InExperiment = False
    ClipCursorToWindow(0, 0, 0, 0, 0)
    frmExp.Hide()

    SendTrackerDataToViWo(False)

    ' Shown whenever at least one position was recorded, including after a cancel or a tracker
    ' error.
    If sPosition <> "" Then
      MsgBox("Recorded positions of sensor 0: " & vbCrLf & vbCrLf & _
      sPosition, MsgBoxStyle.Information, "Tracker Test")
    End If

    Exit Sub
exit_cancel:
    frmMain.SetStatus("Setting offsets has been canceled")
    GoTo done

exit_err:
    MsgBox(s, MsgBoxStyle.Critical, "Tracker Reference Values")
    GoTo done

  End Sub

  ''' <summary>
  ''' Measures sensor 0 at a reference pose the user confirms. It derives offsets for sensors 0 and
  ''' 1, stores them in INISettings.gtsTrackerOffset and applies them to the tracker. ViWo target
  ''' parameters are changed for the measurement and put back at done.
  ''' </summary>
  Public Sub SetTrackerOffsets()
    Dim sOut As String = ""
    Dim lTime As Long
    Dim sensor(1) As Tracker.TrackerSensor
    Dim lRet As Integer
    Dim buttons(0) As Integer
    Dim sOSD As String
    Dim lIndex As Integer
    Dim sNewOffset As String = ""

    Dim dblVolume As Double
    Dim dblThreshold As Double

    Dim dblScaleX As Double
    Dim dblScaleY As Double

    Dim lExpError As Boolean

    lExpError = False

    frmExp.Init(3, 1, 1, frmExp.EXPFLAGS.expfNone)
    buttons(0) = 6
    frmExp.SetResponseButtons(buttons, Keys.None, 2)
    buttons(0) = Keys.F3
    frmExp.SetResponseKeys(buttons, Keys.F3, Keys.F3)
    frmExp.SetRequestText("Set up reference position and press button", Color.Black)
    frmExp.InExperiment = True
    frmExp.SetSize(INISettings.grectExp.Left, INISettings.grectExp.Width, INISettings.grectExp.Top, INISettings.grectExp.Height)
    frmExp.SetProgress(0, "")
    frmExp.ShowBlankScreen(False)
    frmExp.ShowStartScreen()
    frmExp.Show()

    'send tracker data to viwo
    SendTrackerDataToViWo(True)

    'set offsets to 0
    If INIOptions.glTrackerMode = 2 Then
      ' Offsets are cleared before measuring, so the readings below are raw apart from the -85 x
      ' offset used outside tracker mode 2. The new offsets are built from those readings.
      SetOffset(0, 0, 0, 0, 0, 0, 0)
      SetOffset(1, 0, 0, 0, 0, 0, 0)
    Else
      SetOffset(0, -85, 0, 0, 0, 0, 0)
      SetOffset(1, -85, 0, 0, 0, 0, 0)
    End If

    HandPointer.Hide()

    ShowTarget(0, 0)

    'set pointer size etc
    'set pointer threshold to 0
    lIndex = ViWo.GetParameterIndex("Target: Arrow: Threshold")
    If lIndex > -1 Then
      ' Each parameter's current value is saved before it is overridden. The matching restore at
      ' done does the same index lookup, so a parameter that is missing is neither changed nor
      ' restored. The saved Hor Bar Scale value is kept in dblVolume and the Target Scale value in
      ' dblScaleX.
      dblThreshold = Val(gviwoparParameters(lIndex).Value)
      ViWo.Send(ViWo.GetParameterCommand("Target: Arrow: Threshold"), 0)
    End If

    'Set pointer scale 
    lIndex = ViWo.GetParameterIndex("Target: Scale")
    If lIndex > -1 Then
      dblScaleX = Val(gviwoparParameters(lIndex).Value)
      ViWo.Send(ViWo.GetParameterCommand("Target: Scale"), 0)
    End If

    'set hor bar scale
    lIndex = ViWo.GetParameterIndex("Target: Hor Bar Scale")
    If lIndex > -1 Then
      dblVolume = Val(gviwoparParameters(lIndex).Value)
      ViWo.Send(ViWo.GetParameterCommand("Target: Hor Bar Scale"), 100000)
    End If

    'set vert bar scale
    lIndex = ViWo.GetParameterIndex("Target: Vert Bar Scale")
    If lIndex > -1 Then
      dblScaleY = Val(gviwoparParameters(lIndex).Value)
      ViWo.Send(ViWo.GetParameterCommand("Target: Vert Bar Scale"), 10)
    End If

    frmExp.EnableResponse(True)
    lRet = -1
    WaitHP(lTime, 0)

    Dim sFilename As String = ""
    Dim lIndexData As Integer = 0

    ' Builds an OSD label from the folder that follows \NH\, \CI\ or \HI\ in the current
    ' directory. For "…\NH\S01\exp\", InStr finds the marker and adding 4 points just past it. Mid
    ' takes up to 12 characters, "S01\exp\", and the cut at the first backslash leaves " [S01]".
    ' Longer folder names are truncated to 12 characters, and with no marker the label stays
    ' empty.
    If InStr(1, INIOptions.gszCurrentDir, "\NH\") > 0 Then
      lIndexData = InStr(1, INIOptions.gszCurrentDir, "\NH\") + 4
    ElseIf InStr(1, INIOptions.gszCurrentDir, "\CI\") > 0 Then
      lIndexData = InStr(1, INIOptions.gszCurrentDir, "\CI\") + 4
    ElseIf InStr(1, INIOptions.gszCurrentDir, "\HI\") > 0 Then
      lIndexData = InStr(1, INIOptions.gszCurrentDir, "\HI\") + 4
    End If

    If lIndexData > 0 Then
      sFilename = Mid(INIOptions.gszCurrentDir, lIndexData, 12)
      If InStr(1, sFilename, "\") > 0 Then
        sFilename = Left(sFilename, InStr(1, sFilename, "\") - 1)
      End If
      sFilename = " [" & sFilename & "]"
    End If

    'make sure tracker generates a value.
    Do
      Application.DoEvents()
      ' The return value is ignored here because this loop only previews x and y. Tracker errors
      ' are checked after the confirmation click.
      GetCurrentValues(200, 0, sensor(0))
      If gblnCancel Then GoTo exit_cancel

      ' Shows x and y rounded to whole units, plus the folder label.
      sOSD = "x: " & Proc.TStr(Math.Round(sensor(0).sngX)) & ", y: " & Proc.TStr(Math.Round(sensor(0).sngY)) & sFilename
      OSDText(sOSD)
      frmExp.GetResponse(lRet, Date.MinValue)
      WaitHP(lTime, 50)
    Loop Until lRet = frmExp.RESP_NEXT Or lRet = frmExp.RESP_ABORT Or lRet = frmExp.RESP_PREV Or gblnCancel

    ' A cancel or ABORT jumps to done before any offset is computed, so the stored offsets stay as
    ' they were.
    If gblnCancel Or lRet = frmExp.RESP_ABORT Then GoTo exit_cancel

    'get current tracker position data
    sOut = GetCurrentValues(200, 0, sensor(0))
    If Len(sOut) > 0 Then
      sOut = "Tracker problem (sensor 0): " & sOut
      GoTo exit_err
    End If
    sOut = GetCurrentValues(200, 1, sensor(1))
    If Len(sOut) > 0 Then
      sOut = "Tracker problem (sensor 1): " & sOut
      GoTo exit_err
    End If

    sOSD = "Danke!"
    OSDText(sOSD)
    Application.DoEvents()

    'define new offset
    lIndex = 0
    ' Mode 2 zeroes everything for sensor 0 except y, which becomes the negated y reading. For
    ' example, a y reading of 12.5 gives an offset of -12.5, so the reference pose then reads y =
    ' 0.
    If INIOptions.glTrackerMode = 2 Then

      'for flat VW: sensor 0 serves as reference for x
      'for sensor 0, all other values except ele have to be 0
      INISettings.gtsTrackerOffset(lIndex).sngX = 0
      INISettings.gtsTrackerOffset(lIndex).sngY = -sensor(0).sngY
      INISettings.gtsTrackerOffset(lIndex).sngZ = 0
      INISettings.gtsTrackerOffset(lIndex).sngA = 0

    Else

      'for real VW: calculate difference between sensor 0 and reference, add it to -85° dome offset for x
      'for sensor 0, all other values except ele have to be 0
      INISettings.gtsTrackerOffset(lIndex).sngX = -85
      ' Outside mode 2, z becomes the negated z reading of sensor 0, and azimuth comes from the
      ' angle conversions below.
      INISettings.gtsTrackerOffset(lIndex).sngY = 0
      INISettings.gtsTrackerOffset(lIndex).sngZ = -sensor(0).sngZ
      ' The negated azimuth and elevation are converted from geodesic to horizontal-polar and
      ' back. The same two fields serve as input and output of the second call. The elevation
      ' result is then overwritten with 0.
      Geodesic2HorizontalPolar(-sensor(0).sngA, -sensor(0).sngE, INISettings.gtsTrackerOffset(lIndex).sngA, INISettings.gtsTrackerOffset(lIndex).sngE)
      HorizontalPolar2Geodesic(INISettings.gtsTrackerOffset(lIndex).sngA, INISettings.gtsTrackerOffset(lIndex).sngE, INISettings.gtsTrackerOffset(lIndex).sngA, INISettings.gtsTrackerOffset(lIndex).sngE)

    End If
    ' Elevation and roll offsets are 0 for sensor 0 in both modes.
    INISettings.gtsTrackerOffset(lIndex).sngE = 0
    INISettings.gtsTrackerOffset(lIndex).sngR = 0

    'for sensor 1, same offset for azimuth and x
    'plus 10 for z to make sure sensor 1 does not bump into head (otherwise, no signal is obtained)
    'all other values must be 0
    lIndex = 1
    ' Sensor 1 gets zero x, z and azimuth in mode 2. Otherwise it gets the -85 x, sensor 0's
    ' negated z plus 10, and sensor 0's azimuth. For example, a z reading of 30 gives -20.
    If INIOptions.glTrackerMode = 2 Then
      INISettings.gtsTrackerOffset(lIndex).sngX = 0
      INISettings.gtsTrackerOffset(lIndex).sngZ = 0
      INISettings.gtsTrackerOffset(lIndex).sngA = 0
    Else
      INISettings.gtsTrackerOffset(lIndex).sngX = -85
      INISettings.gtsTrackerOffset(lIndex).sngZ = -sensor(0).sngZ + 10
      INISettings.gtsTrackerOffset(lIndex).sngA = INISettings.gtsTrackerOffset(0).sngA
    End If
    INISettings.gtsTrackerOffset(lIndex).sngY = 0
    INISettings.gtsTrackerOffset(lIndex).sngE = 0
    INISettings.gtsTrackerOffset(lIndex).sngR = 0

    'show message box asking if change will be made

    For lIndex = 0 To 1
      ' The sensor array is reused to hold the rounded offsets for the message, because the
      ' readings are no longer needed.
      sensor(lIndex).sngX = Math.Round(INISettings.gtsTrackerOffset(lIndex).sngX, 2)
      sensor(lIndex).sngY = Math.Round(INISettings.gtsTrackerOffset(lIndex).sngY, 2)
      sensor(lIndex).sngZ = Math.Round(INISettings.gtsTrackerOffset(lIndex).sngZ, 2)
      sensor(lIndex).sngA = Math.Round(INISettings.gtsTrackerOffset(lIndex).sngA, 2)
      sensor(lIndex).sngE = Math.Round(INISettings.gtsTrackerOffset(lIndex).sngE, 2)
      sensor(lIndex).sngR = Math.Round(INISettings.gtsTrackerOffset(lIndex).sngR, 2)

      sNewOffset &= "Sensor " & lIndex & ": " _
      & vbCrLf & "  x: " & Proc.TStr(sensor(lIndex).sngX) _
      & vbCrLf & "  y: " & Proc.TStr(sensor(lIndex).sngY) _
      & vbCrLf & "  z: " & Proc.TStr(sensor(lIndex).sngZ) _
      & vbCrLf & "  A: " & Proc.TStr(sensor(lIndex).sngA) _
      & vbCrLf & "  E: " & Proc.TStr(sensor(lIndex).sngE) & vbCrLf & vbCrLf

      ' In mode 2 only sensor 0 is listed, but the loop below applies both sensors' offsets in
      ' every mode.
      If INIOptions.glTrackerMode = 2 Then Exit For

    Next lIndex

    'apply offsets
    For lIndex = 0 To 1
      ' Sends the new offsets for both sensors to the tracker, in sensor order.
      SetOffset(lIndex, INISettings.gtsTrackerOffset(lIndex).sngX, INISettings.gtsTrackerOffset(lIndex).sngY, INISettings.gtsTrackerOffset(lIndex).sngZ, INISettings.gtsTrackerOffset(lIndex).sngA, INISettings.gtsTrackerOffset(lIndex).sngE, INISettings.gtsTrackerOffset(lIndex).sngR)
    Next

    ' Marks the new offsets as applied, so the reset loop at done is skipped. On cancel or error
    ' it stays False.
    lExpError = True
    MsgBox("Offset values changed successfully" & vbCrLf & vbCrLf & sNewOffset, MsgBoxStyle.Information, "Tracker Reference Values")


done:

    'reset pointer threshold
    lIndex = ViWo.GetParameterIndex("Target: Arrow: Threshold")
    ' Restores the four ViWo values saved before the measurement. This runs on success, cancel and
    ' error alike.
    If lIndex > -1 Then
      ViWo.Send(ViWo.GetParameterCommand("Target: Arrow: Threshold"), dblThreshold)
    End If
    'reset scale
    lIndex = ViWo.GetParameterIndex("Target: Scale")
    If lIndex > -1 Then
      ViWo.Send(ViWo.GetParameterCommand("Target: Scale"), dblScaleX)
    End If

    'reset hor bar scale
    lIndex = ViWo.GetParameterIndex("Target: Hor Bar Scale")
    If lIndex > -1 Then
      ViWo.Send(ViWo.GetParameterCommand("Target: Hor Bar Scale"), dblVolume)
    End If

    'reset vert bar scale
    lIndex = ViWo.GetParameterIndex("Target: Vert Bar Scale")
    If lIndex > -1 Then
      ViWo.Send(ViWo.GetParameterCommand("Target: Vert Bar Scale"), dblScaleY)
    End If


    frmExp.InExperiment = False
    ' Unlike TrackerTest, the form is left showing its end screen instead of being hidden.
    frmExp.ShowEndScreen()
    ClipCursorToWindow(0, 0, 0, 0, 0)

    'reset offsets if they were not changed...
    If lExpError = False Then
      ' Runs only when the offsets were not applied. It sends the stored gtsTrackerOffset values
      ' again, which were not changed on those paths, and so undoes the zeroing done at the start.
      For lIndex = 0 To 1
        SetOffset(lIndex, INISettings.gtsTrackerOffset(lIndex).sngX, INISettings.gtsTrackerOffset(lIndex).sngY, INISettings.gtsTrackerOffset(lIndex).sngZ, INISettings.gtsTrackerOffset(lIndex).sngA, INISettings.gtsTrackerOffset(lIndex).sngE, INISettings.gtsTrackerOffset(lIndex).sngR)
      Next lIndex
    End If

    'send tracker data to viwo
    SendTrackerDataToViWo(False)

    Exit Sub
exit_cancel:
    frmMain.SetStatus("Setting offsets has been cancelled")
    GoTo done

exit_err:
    MsgBox(sOut, MsgBoxStyle.Critical, "Tracker Reference Values")
    GoTo done
  End Sub

  ''' <summary>
  ''' Shows mean signed bias. For types 0 and 6 this is the mean of response minus target over
  ''' finished items. For two-target types it is separate ITD and ILD bias values after optional
  ''' exclusions. Other types get a message.
  ''' </summary>
  Private Sub ShowBias()

    Dim lBias As Integer = 0
    Dim dblMeanBias As Double

    Select Case INISettings.glExpType
      Case 0, 6
        dblMeanBias = 0
        With ItemList
          For lIndex As Integer = 0 To (.ItemCount - 1)
            ' Only items with status FinishedOK and a non-empty response are counted. Val turns an
            ' empty target into 0.
            If .ItemStatus(lIndex, "") = clsItemList.Status.FinishedOK And .Item(lIndex, "RESPONSE AZIMUTH") <> "" Then
              'check for target azimuth and response azimuth
              dblMeanBias += (Val(.Item(lIndex, "RESPONSE AZIMUTH")) - Val(.Item(lIndex, "TARGET AZIMUTH")))
              lBias += 1
            End If
          Next lIndex
        End With
        ' Guards the division, so a list without valid items gets a warning instead of a result.
        If lBias > 0 Then
          MsgBox("Bias: " & Proc.TStr(Math.Round(dblMeanBias / lBias, 2)) & " deg" & vbCrLf & _
          "Valid items: " & Proc.TStr(lBias), MsgBoxStyle.OkOnly, "Show Bias")
        Else
          MsgBox("No valid items!", MsgBoxStyle.Exclamation, "Show Bias")
        End If

      ' Two-target experiments read a different column pair depending on type, chosen just below.
      Case 1, 3, 4, 7, 9, 10

        Dim bDisregardConsistency As Boolean = False
        Dim bExclValues As Boolean = False
        Dim dblMeanBiasITD As Double = 0
        Dim dblMeanBiasILD As Double = 0
        Dim lTargetAzi As String = ""
        Dim lRespAzi As String = ""
        Dim lIndex As Integer

        Select Case INISettings.glExpType
          Case 1, 7
            lTargetAzi = "TARGET AZIMUTH"
            lRespAzi = "ILD AZIMUTH"
          Case 3, 4, 9, 10
            lTargetAzi = "ITD TARGET AZIMUTH"
            lRespAzi = "ILD TARGET AZIMUTH"
        End Select

        'outside ref/out of range?

        If MsgBox("Do you want to EXCLUDE consistent items?" & vbCrLf & "(" & lTargetAzi & " = " & lRespAzi & ")", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Show Bias") = MsgBoxResult.Yes Then bDisregardConsistency = True

        'exclude outside reference?
        If MsgBox("Do you want to EXCLUDE items with a target azimuth below -45° and above 45°?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Show Bias") = MsgBoxResult.Yes Then bExclValues = True

        With ItemList
          For lIndex = 0 To (.ItemCount - 1)
            If .ItemStatus(lIndex, "") = clsItemList.Status.FinishedOK And .Item(lIndex, "RESPONSE AZIMUTH") <> "" Then
              'check for target azimuth and response azimuth
              If bDisregardConsistency = True And Val(.Item(lIndex, lTargetAzi)) = Val(.Item(lIndex, lRespAzi)) Then Continue For
              ' Only a target magnitude above 45 is excluded, so ±45 itself stays in.
              If bExclValues = True And Math.Abs(Val(.Item(lIndex, lTargetAzi))) > 45 Then Continue For
              ' The error toward each target is signed so that a response between the two targets
              ' counts as positive for both. With targets 30 and 10 and response 20, the ITD bias
              ' is +10 and the ILD bias is +10.
              If Val(.Item(lIndex, lTargetAzi)) > Val(.Item(lIndex, lRespAzi)) Then
                dblMeanBiasITD = dblMeanBiasITD + Val(.Item(lIndex, lTargetAzi)) - Val(.Item(lIndex, "RESPONSE AZIMUTH"))
                dblMeanBiasILD = dblMeanBiasILD + Val(.Item(lIndex, "RESPONSE AZIMUTH")) - Val(.Item(lIndex, lRespAzi))
              Else
                dblMeanBiasITD = dblMeanBiasITD + Val(.Item(lIndex, "RESPONSE AZIMUTH")) - Val(.Item(lIndex, lTargetAzi))
                dblMeanBiasILD = dblMeanBiasILD + Val(.Item(lIndex, lRespAzi)) - Val(.Item(lIndex, "RESPONSE AZIMUTH"))
              End If
              lBias += 1
            End If
          Next lIndex
        End With
        If lBias > 0 Then
          MsgBox("ITD Bias: " & Proc.TStr(Math.Round(dblMeanBiasITD / lBias, 2)) & " deg" & vbCrLf & _
          "ILD Bias: " & Proc.TStr(Math.Round(dblMeanBiasILD / lBias, 2)) & " deg" & vbCrLf & _
          "Valid items: " & Proc.TStr(lBias), MsgBoxStyle.OkOnly, "Show Bias")
        Else
          MsgBox("No valid items!", MsgBoxStyle.Exclamation, "Show Bias")
        End If

      ' The same message is shown for every experiment type not listed above.
      Case Else
        MsgBox("Not implemented for this procedure and electric stimulation!", MsgBoxStyle.Exclamation, "Show Bias")
    End Select

  End Sub

  'Plot Bias
  Private Sub PlotBias()

    ' j is used after the search loops to address the matched group, so it must not be changed
    ' between the search and the update.
    Dim i, j, lFound, lItemCount As Integer
    Dim sBias As String
    Dim sIncon As String
    Dim dblMeanBias, dblMeanBiasILD, dblMeanBiasITD As Double
    Dim s As String = Nothing

    Dim Items() As Item
    Dim Item As Item

    sBias = Nothing
    sIncon = Nothing
    s = Nothing

    'check if connected and Outputstable
    If gblnOutputStable = False Then
      ' The Else part is skipped, and the message is shown at done.
      s = "Not connected to Output (Matlab)!"
    Else

      Select Case INISettings.glExpType

        Case 0, 6

          With ItemList
            ' An empty list leaves s Nothing, so done shows no message.
            If .ItemCount = 0 Then GoTo done
            lItemCount = 0
            ' Sized to the item count, which is the most groups possible; it is trimmed once the
            ' real count is known.
            ReDim Items(.ItemCount - 1)

            'get data
            For i = 0 To .ItemCount - 1

              ' The key is computed for every item, but it is used only when the item has a
              ' response. This branch does not test ItemStatus.
              Item.incon = Math.Abs((Val(.Item(i, "TARGET AZIMUTH")) - Val(.Item(i, "ILD AZIMUTH"))))

              If .Item(i, "RESPONSE AZIMUTH") <> "" Then

                ' Item is one scratch structure reused for every row, so its bias array is kept at
                ' a single element holding the current value.
                ReDim Preserve Item.bias(0)
                Item.bias(0) = Val(.Item(i, "RESPONSE AZIMUTH")) - Val(.Item(i, "TARGET AZIMUTH"))

                'find out of list has already item with that ITD
                lFound = 0
                If lItemCount > 0 Then
                  For j = 0 To UBound(Items)
                    If Items(j).lNr > 0 And Items(j).incon = Item.incon Then lFound = 1
                    If lFound Then Exit For
                  Next j
                End If

                'Create new subitem
                If lFound = 0 Then
                  ' A new group is placed at the next free slot, which keeps groups in order of
                  ' first appearance.
                  With Items(lItemCount)
                    .incon = Item.incon
                    ReDim Preserve .bias(0)
                    .bias(0) = Item.bias(0)
                    .lNr = 1  'Number of subitems
                  End With
                  lItemCount += 1
                Else
                  With Items(j)
                    ' lNr is used as the new index before it is incremented, so the array grows by
                    ' exactly one element.
                    ReDim Preserve .bias(.lNr)
                    .bias(.lNr) = Item.bias(0)
                    .lNr += 1  'Number of subitems
                  End With
                End If

              End If

            Next i

            If lItemCount = 0 Then
              MsgBox("There is no item with a valid 'Correct' entry.", MsgBoxStyle.Critical)
              GoTo done
            End If

            'resize items
            ReDim Preserve Items(lItemCount - 1)

            'Calculate the mean response azimuth values
            For i = 0 To lItemCount - 1
              ' After the For loop, j is one past the last index, so dividing by j gives the mean.
              ' For example, biases 4, -2 and 7 end with j = 3 and a mean of 3.
              dblMeanBias = 0
              For j = 0 To GetUbound(Items(i).bias)
                dblMeanBias += Items(i).bias(j)
              Next j
              dblMeanBias = dblMeanBias / j
              ' lItemCount is at least 1 here, so every value goes through the Else branch, which
              ' joins values with ';' into a row vector.
              If lItemCount = 0 Then
                sIncon = Proc.TStr(Items(i).incon)
                sBias = Proc.TStr(dblMeanBias)
              Else
                sIncon = sIncon & ";" & Proc.TStr(Items(i).incon)
                sBias = sBias & ";" & Proc.TStr(dblMeanBias)
              End If
            Next i

            If lItemCount > 0 Then
              ' Any non-empty return from STIM.Matlab is treated as an error and shown at done.
              s = STIM.Matlab("figure;plot([" & sIncon & "],[" & sBias & "],'o');legend('bias','location','best');xlabel('Inconsistency');ylabel('Bias [deg]');")
              If Len(s) Then GoTo done
            Else
              MsgBox("No valid items!", MsgBoxStyle.Exclamation, "Show Bias")
            End If

          End With
        ' Same grouping as above, but with separate ITD and ILD bias series and the two exclusion
        ' questions asked first.
        Case 1, 3, 4, 7, 9, 10 'variable ITD and varying ILD experiment, Hi Papers

          Dim bDisregardConsistency As Boolean = False
          Dim bExclValues As Boolean = False
          Dim sBiasITD As String = Nothing
          Dim sBiasILD As String = Nothing
          Dim lTargetAzi As String = ""
          Dim lRespAzi As String = ""

          Select Case INISettings.glExpType
            Case 1, 7
              lTargetAzi = "TARGET AZIMUTH"
              lRespAzi = "ILD AZIMUTH"
            Case 3, 4, 9, 10
              lTargetAzi = "ITD TARGET AZIMUTH"
              lRespAzi = "ILD TARGET AZIMUTH"
          End Select

          'outside ref/out of range?
          If MsgBox("Do you want to EXCLUDE consistent items?" & vbCrLf & "(" & lTargetAzi & " = " & lRespAzi & ")", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Show Bias") = MsgBoxResult.Yes Then bDisregardConsistency = True

          'exclude outside reference?
          If MsgBox("Do you want to EXCLUDE items with a target azimuth below -45° and above 45°?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Show Bias") = MsgBoxResult.Yes Then bExclValues = True

          With ItemList
            ' Exits quietly on an empty list, after the two questions have already been answered.
            If .ItemCount = 0 Then GoTo done
            lItemCount = 0
            ReDim Items(.ItemCount - 1)

            'get data
            For i = 0 To .ItemCount - 1

              ' Here items must be FinishedOK, and the consistency and ±45 filters are applied
              ' before any grouping.
              If .ItemStatus(i, "") = clsItemList.Status.FinishedOK And .Item(i, "RESPONSE AZIMUTH") <> "" Then
                If bDisregardConsistency = True And Val(.Item(i, lTargetAzi)) = Val(.Item(i, lRespAzi)) Then Continue For
                If bExclValues = True And Math.Abs(Val(.Item(i, lTargetAzi))) > 45 Then Continue For

                ' Example: ITD target 30 and ILD target 10 give a key of 20.
                Item.incon = Math.Abs((Val(.Item(i, lTargetAzi)) - Val(.Item(i, lRespAzi))))

                'Array for collecting the repsonse azimuths
                ReDim Preserve Item.biasITD(0)
                ReDim Preserve Item.biasILD(0)

                ' Uses the same sign rule as ShowBias, so the plotted means match its per-item
                ' definition.
                If Val(.Item(i, lTargetAzi)) > Val(.Item(i, lRespAzi)) Then
                  Item.biasITD(0) = Val(.Item(i, lTargetAzi)) - Val(.Item(i, "RESPONSE AZIMUTH"))
                  Item.biasILD(0) = Val(.Item(i, "RESPONSE AZIMUTH")) - Val(.Item(i, lRespAzi))
                Else
                  Item.biasITD(0) = Val(.Item(i, "RESPONSE AZIMUTH")) - Val(.Item(i, lTargetAzi))
                  Item.biasILD(0) = Val(.Item(i, lRespAzi)) - Val(.Item(i, "RESPONSE AZIMUTH"))
                End If

                'find out of list has already item with that ITD
                lFound = 0
                If lItemCount > 0 Then
                  For j = 0 To UBound(Items)
                    If Items(j).lNr > 0 And Items(j).incon = Item.incon Then lFound = 1
                    If lFound Then Exit For
                  Next j
                End If

                'Create new subitem
                If lFound = 0 Then
                  With Items(lItemCount)
                    .incon = Item.incon
                    ReDim Preserve .biasITD(0)
                    .biasITD(0) = Item.biasITD(0)
                    ReDim Preserve .biasILD(0)
                    .biasILD(0) = Item.biasILD(0)
                    .lNr = 1  'Number of subitems
                  End With
                  lItemCount += 1
                Else
                  With Items(j)
                    ReDim Preserve .biasITD(.lNr)
                    .biasITD(.lNr) = Item.biasITD(0)
                    ReDim Preserve .biasILD(.lNr)
                    .biasILD(.lNr) = Item.biasILD(0)
                    .lNr += 1  'Number of subitems
                  End With
                End If

              End If

            Next i

            If lItemCount = 0 Then
              MsgBox("There is no item with a valid 'Correct' entry.", MsgBoxStyle.Critical)
              GoTo done
            End If

            'resize items
            ReDim Preserve Items(lItemCount - 1)

            'Calculate the mean response azimuth values
            For i = 0 To lItemCount - 1
              dblMeanBiasITD = 0
              For j = 0 To GetUbound(Items(i).biasITD)
                dblMeanBiasITD += Items(i).biasITD(j)
              Next j
              ' Each bias array has lNr elements, so both divisions use the same count.
              dblMeanBiasITD = dblMeanBiasITD / j
              dblMeanBiasILD = 0
              For j = 0 To GetUbound(Items(i).biasILD)
                dblMeanBiasILD += Items(i).biasILD(j)
              Next j
              dblMeanBiasILD = dblMeanBiasILD / j
              If lItemCount = 0 Then
                sIncon = Proc.TStr(Items(i).incon)
                sBiasITD = Proc.TStr(dblMeanBiasITD)
                sBiasILD = Proc.TStr(dblMeanBiasILD)
              Else
                sIncon = sIncon & ";" & Proc.TStr(Items(i).incon)
                sBiasITD = sBiasITD & ";" & Proc.TStr(dblMeanBiasITD)
                sBiasILD = sBiasILD & ";" & Proc.TStr(dblMeanBiasILD)
              End If
            Next i

            If lItemCount > 0 Then
              ' Both series share the inconsistency x values, and hold lets the second plot draw
              ' onto the same figure.
              s = STIM.Matlab("figure;plot([" & sIncon & "],[" & sBiasITD & "],'o');hold;plot([" & sIncon & "],[" & sBiasILD & "],'o');legend('ITD Bias','ILD Bias','location','best');xlabel('Inconsistency');ylabel('Bias [deg]');")
              ' In this branch, only a return containing "error" (any case) counts as failure.
              ' Other text falls through to Exit Sub without a message.
              If InStr(LCase(s), "error") Then GoTo done
            Else
              MsgBox("No valid items!", MsgBoxStyle.Exclamation, "Show Bias")
            End If
          End With

        Case Else
          ' Goes straight to done to show the message; the connection check has already passed.
          s = "Not implemented for this procedure and electric stimulation!"
          GoTo done

      End Select

      ' Success paths leave here so that done shows nothing.
      Exit Sub

    End If

' Reached when not connected, on early exits and on plot errors. s is shown only when it was set.
done:

    'show error?
    If s <> Nothing Then MsgBox(s, MsgBoxStyle.Critical, "Plot Bias")
  End Sub

  ''' <summary>
  ''' Builds a frmResult table per ILD_T value with mean response azimuth, population standard
  ''' deviation and item count, sorted by ILD. Execute calls it for glExpType 5.
  ''' </summary>
  Private Sub ShowResults()
    Dim frmRes As New frmResult
    Dim lItemCount, i, j, lFound As Integer
    Dim Item As Item
    Dim Items() As Item
    Dim dblMeanResponseAzi, dblStd As Double

    'get pointer to itemlist
    With ItemList

      ' Init runs before the empty-list check, so clean_up always receives an initialised form.
      frmRes.Init()
      If .ItemCount = 0 Then
        GoTo clean_up
      End If

      lItemCount = 0

      ReDim Items(.ItemCount - 1)

      'get data
      For i = 0 To .ItemCount - 1

        Item.ILD = Val(.Item(i, "ILD_T"))

        ' Only the response must be present; ItemStatus is not checked here.
        If .Item(i, "RESPONSE AZIMUTH") <> "" Then

          ReDim Preserve Item.ResponseAzi(0)
          Item.ResponseAzi(0) = Val(.Item(i, "RESPONSE AZIMUTH"))

          'find out of list has already item with that ITD
          lFound = 0
          If lItemCount > 0 Then
            For j = 0 To UBound(Items)
              If Items(j).lNr > 0 And Items(j).ILD = Item.ILD Then lFound = 1
              If lFound Then Exit For
            Next j
          End If

          'Create new subitem
          If lFound = 0 Then
            With Items(lItemCount)
              .ILD = Item.ILD
              ReDim Preserve .ResponseAzi(0)
              .ResponseAzi(0) = Item.ResponseAzi(0)
              .lNr = 1  'Number of subitems
            End With
            lItemCount += 1
          Else
            With Items(j)
              ReDim Preserve .ResponseAzi(.lNr)
              .ResponseAzi(.lNr) = Item.ResponseAzi(0)
              .lNr += 1  'Number of subitems
            End With
          End If

        End If

      Next i

    End With

    If lItemCount = 0 Then
      MsgBox("There is no item with a valid 'Correct' entry.", MsgBoxStyle.Critical)
      GoTo clean_up
    End If

    'resize items
    ReDim Preserve Items(lItemCount - 1)
    ' With glExpType 5, SortArray orders the groups by ILD in ascending order.
    SortArray(Items)

    'Create new result list
    With frmRes.ResultList
      .AddCol("Index", clsItemList.ItemListFlags.ifString, "", 0, 0)
      .AddCol("ILD", clsItemList.ItemListFlags.ifString, "", 0, 0)
      .AddCol("Mean Response Azimuth", clsItemList.ItemListFlags.ifString, "", 0, 0)
      .AddCol("Std", clsItemList.ItemListFlags.ifString, "", 0, 0)
      .AddCol("# of Items", clsItemList.ItemListFlags.ifString, "", 0, 0)
      ' The row count is set before the loop, so each row can be filled by index.
      .ItemCount = lItemCount
      For i = 0 To lItemCount - 1
        .Item(i, "Index") = Proc.TStr(i + 1)
        .Item(i, "ILD") = Proc.TStr(Items(i).ILD)

        'Calculate the mean response azimuth values
        dblMeanResponseAzi = 0
        dblStd = 0
        For j = 0 To GetUbound(Items(i).ResponseAzi)
          dblMeanResponseAzi += Items(i).ResponseAzi(j)
        Next j
        ' As in PlotBias, j ends at the group's element count.
        dblMeanResponseAzi = dblMeanResponseAzi / j

        .Item(i, "Mean Response Azimuth") = Proc.TStr(Math.Round(dblMeanResponseAzi, 2))
        For j = 0 To GetUbound(Items(i).ResponseAzi)
          dblStd += (Math.Pow(Items(i).ResponseAzi(j) - dblMeanResponseAzi, 2))
        Next j

        ' Population standard deviation, dividing by the count. For example, responses 10 and 20
        ' give a mean of 15, a squared sum of 50 and a Std of 5.
        .Item(i, "Std") = Proc.TStr(Math.Round(Math.Sqrt(dblStd / j), 2))
        .Item(i, "# of Items") = Proc.TStr(Items(i).lNr)

      Next i

    End With

    'Show results
    frmRes.Text = "Results"
    ' Sets the form's PostFix to "correct".
    frmRes.PostFix = "correct"
    frmRes.Show()

    'Set optimal column widths
    frmRes.SetOptimalColWidth()

clean_up:
    ' Drops the local reference; the shown form stays open.
    frmRes = Nothing
  End Sub

  'plot RMS error
  Private Sub PlotRMSError()

    ' Items groups by the column-3 target and ItemsITD by the column-4 target, so each item adds a
    ' squared error to one group in each array.
    Dim Items(), ItemsITD(), tmp, tmpITD As Item
    Dim i, lIndex, lILDItemCount, lITDItemCount As Integer
    Dim s As String = Nothing
    Dim s_ResponseAziCorr As String
    Dim s_ITDCorr As String
    Dim s_ResponseAziIncorr As String
    Dim s_ITDIncorr As String
    Dim s_Legend As String
    Dim bItemFound As Boolean

    lILDItemCount = 0
    lITDItemCount = 0

    'check if connected and Outputstable
    If gblnOutputStable = False Then
      s = "Not connected to Output (Matlab)!"
      GoTo done
    End If

    With ItemList
      ' With an empty list these become zero-length arrays, the loop is skipped and the "no valid
      ' items" message follows.
      ReDim Items(.ItemCount - 1)
      ReDim ItemsITD(.ItemCount - 1)

      For i = 0 To .ItemCount - 1

        'default values
        tmp = Nothing
        ' Both scratch structures are reset so that no values carry over from the previous row.
        tmpITD = Nothing

        ' Columns 3 and 4 are read by position, not by name. AndAlso stops at the first empty
        ' field.
        If .ItemStatus(i, "") = clsItemList.Status.FinishedOK AndAlso _
           .Item(i, "RESPONSE AZIMUTH") <> "" AndAlso _
           .Item(i, 3) <> "" AndAlso _
           .Item(i, 4) <> "" Then

          ' Each squared error is measured against its own target. For example, a column-3 target
          ' of 30 and a response of 20 give 100 for the first group.
          tmp.TargetAzi = Val(.Item(i, 3))
          tmpITD.TargetAzi = Val(.Item(i, 4))
          tmp.RMS = Math.Pow((Val(.Item(i, 3)) - Val(.Item(i, "RESPONSE AZIMUTH"))), 2)
          tmpITD.RMS = Math.Pow((Val(.Item(i, 4)) - Val(.Item(i, "RESPONSE AZIMUTH"))), 2)

          'Search for item with the target azimuth
          bItemFound = False
          lIndex = 0
          If lILDItemCount > 0 Then
            ' Only slots already filled are searched. Exit For leaves lIndex on the match for the
            ' update below.
            For lIndex = 0 To lILDItemCount - 1
              If Items(lIndex).TargetAzi = tmp.TargetAzi Then bItemFound = True
              If bItemFound Then Exit For
            Next lIndex
          End If

          'Create new subitem
          If bItemFound = False Then
            ' lIndex equals lILDItemCount after an unsuccessful search, but the new group is
            ' placed explicitly at the counter.
            With Items(lILDItemCount)
              .TargetAzi = tmp.TargetAzi
              .RMS = tmp.RMS
              .lNr = 1  'Number of subitems
            End With
            lILDItemCount += 1
          Else
            With Items(lIndex)
              .RMS += tmp.RMS
              .lNr += 1  'Number of subitems
            End With
          End If

          'Search for item with the target azimuth
          bItemFound = False
          ' lIndex is reused for the second array's search, after the first array's update has
          ' finished.
          If lITDItemCount > 0 Then
            For lIndex = 0 To lITDItemCount - 1
              If ItemsITD(lIndex).TargetAzi = tmpITD.TargetAzi Then bItemFound = True
              If bItemFound Then Exit For
            Next lIndex
          End If

          'Create new subitem
          If bItemFound = False Then
            With ItemsITD(lITDItemCount)
              .TargetAzi = tmpITD.TargetAzi
              .RMS = tmpITD.RMS
              .lNr = 1  'Number of subitems
            End With
            lITDItemCount += 1
          Else
            With ItemsITD(lIndex)
              .RMS += tmpITD.RMS
              .lNr += 1  'Number of subitems
            End With
          End If

        End If
      Next i

      ' Both arrays need at least one group. They always fill together, since every accepted item
      ' adds to both.
      If lILDItemCount = 0 Or lITDItemCount = 0 Then
        MsgBox("There are no valid items in the item list.", MsgBoxStyle.Critical)
        GoTo done
      End If

      'resize items
      ReDim Preserve Items(lILDItemCount - 1)
      ' Groups are sorted by target azimuth so the plotted x values increase.
      SortArray(Items)

      ReDim Preserve ItemsITD(lITDItemCount - 1)
      SortArray(ItemsITD)

      'prepare data for plot
      s_ResponseAziCorr = Nothing
      s_ITDCorr = Nothing
      s_ResponseAziIncorr = Nothing
      s_ITDIncorr = Nothing
      For lIndex = 0 To lILDItemCount - 1
        s_ResponseAziCorr &= " " & Proc.TStr(Items(lIndex).TargetAzi)
        ' Takes the root of the mean squared error per group, to three decimals. For example,
        ' squared errors of 100 and 36 give √68 ≈ 8.246.
        s_ResponseAziIncorr &= " " & Proc.TStr(Math.Round(Math.Sqrt(Items(lIndex).RMS / Items(lIndex).lNr), 3))
      Next lIndex
      For lIndex = 0 To lITDItemCount - 1
        s_ITDCorr &= " " & Proc.TStr(ItemsITD(lIndex).TargetAzi)
        s_ITDIncorr &= " " & Proc.TStr(Math.Round(Math.Sqrt(ItemsITD(lIndex).RMS / ItemsITD(lIndex).lNr), 3))
      Next lIndex

      'Call Matlab function
      s_Legend = ""
      ' The legend order depends on experiment type. Other types leave s_Legend empty.
      Select Case INISettings.glExpType
        Case 2, 4, 8, 10
          s_Legend = "'ILD','ITD'"
        Case 1, 3, 7, 9
          s_Legend = "'ITD','ILD'"
      End Select
      ' Passes x and y vectors for both series, the axis labels and the legend names to
      ' PlotRMSError. A non-empty return is shown at done.
      s = STIM.Matlab("PlotRMSError([" & s_ResponseAziCorr & "],[" & s_ResponseAziIncorr & "],[" & s_ITDCorr & "],[" & s_ITDIncorr & "],'Azimuth [deg]','RMSE', " & s_Legend & ")")
      If Len(s) Then GoTo done

    End With

done:
    If s <> Nothing Then MsgBox(s, MsgBoxStyle.Critical, "Plot RMS Error")
  End Sub

  ''' <summary>
  ''' Sorts in place in ascending order by swapping pairs: by ILD for glExpType 5, otherwise by
  ''' TargetAzi. Equal keys are not swapped. A one-element array is left as it is. The return value
  ''' is always Nothing.
  ''' </summary>
  Private Function SortArray(ByRef ItemArr() As Item) As Object

    Dim i, j As Integer
    ' A one-element array serves as the swap buffer for whole Item structures.
    Dim tmp(0) As Item

    Select Case INISettings.glExpType
      Case 5
        For i = 0 To UBound(ItemArr) - 1
          For j = i + 1 To UBound(ItemArr)
            If (ItemArr(i).ILD > ItemArr(j).ILD) Then
              tmp(0) = ItemArr(i)
              ItemArr(i) = ItemArr(j)
              ItemArr(j) = tmp(0)
            End If
          Next j
        Next i
      Case Else
        For i = 0 To UBound(ItemArr) - 1
          For j = i + 1 To UBound(ItemArr)
            If (ItemArr(i).TargetAzi > ItemArr(j).TargetAzi) Then
              tmp(0) = ItemArr(i)
              ItemArr(i) = ItemArr(j)
              ItemArr(j) = tmp(0)
            End If
          Next j
        Next i
    End Select

    SortArray = Nothing

  End Function

  'ShowRMSError
  Private Sub ShowRMSError()

    Dim sMsg As String = Nothing
    Dim lNr As Integer
    Dim lIndex As Integer
    Dim bDisregardZeroITDILD As Boolean = False
    Dim dblRMSITD As Double
    Dim dblRMSILD As Double
    Dim lValidItemsITD As Integer
    Dim lValidItemsILD As Integer
    Dim u As Integer
    Dim frmInput As frmInputBox

    'get item list
    With ItemList

      Select Case INISettings.glExpType

        ' Single-target types: a single RMS error of the response against TARGET AZIMUTH.
        Case 0, 1, 2, 6, 7, 8

          dblRMSITD = 0
          lNr = 0
          ' Only types 0 and 6 are asked about skipping zero-cue items; other types count every
          ' valid item.
          If INISettings.glExpType = 0 Or INISettings.glExpType = 6 Then
            If MsgBox("Do you want to ignore items with ITD=0 or ILD=0?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Ignore ITD/ILD=0?") = MsgBoxResult.Yes Then bDisregardZeroITDILD = True
          End If
          For lIndex = 0 To .ItemCount - 1
            ' Compares the raw cell text with "0", so only cells that read exactly 0 are skipped.
            If bDisregardZeroITDILD = True And (.Item(lIndex, "ITD_T") = "0" Or .Item(lIndex, "ILD_T") = "0") Then Continue For
            If .ItemStatus(lIndex, "") = clsItemList.Status.FinishedOK And .Item(lIndex, "RESPONSE AZIMUTH") <> "" And .Item(lIndex, "TARGET AZIMUTH") <> "" Then
              dblRMSITD += Math.Pow((Val(.Item(lIndex, "RESPONSE AZIMUTH")) - Val(.Item(lIndex, "TARGET AZIMUTH"))), 2)
              lNr += 1
            End If
          Next lIndex

          ' When no item qualifies, no message is shown at all.
          If lNr <> 0 Then
            dblRMSITD = Math.Sqrt(dblRMSITD / lNr)
            MsgBox("RMS Error: " & Proc.TStr(Math.Round(dblRMSITD, 3)) & "°" & vbCrLf & _
                   vbCrLf & "(" & Proc.TStr(lNr) & " valid items)", MsgBoxStyle.Information, "Show RMS Error")
          End If

        Case 3, 4, 9, 10

          '--------------------------------------------------
          ' NH with electrical stimulation
          '--------------------------------------------------
          dblRMSITD = 0
          ' Two-target types: separate RMS errors against the ITD and ILD targets, each limited to
          ' targets within the range the user enters.
          dblRMSILD = 0
          lValidItemsITD = 0
          lValidItemsILD = 0

          'ask for maximum valid target azimuth
          'create and initialize input dial box
          frmInput = New frmInputBox

          'add variables to the form
          'Note: Name is required to identify variables in
          'the VariablesArr() array, Val is just a default value
          frmInput.Add("Ignore Target Azimuth beyond +/- ", FWintern.VariableFlags.vfFixed _
            Or FWintern.VariableFlags.vfInteger _
            Or FWintern.VariableFlags.vfMinMaxEnabled _
            Or FWintern.VariableFlags.vfShowUnit, _
            Proc.TStr(mlRange), "deg", 0, 180)
          frmInput.SetLeft = frmMain.Left + 100
          frmInput.SetTop = frmMain.Top + 200

          'show form (modal)
          If frmInput.ShowForm("Ignore Target Azimuth values beyond...") Then
          Else 'Cancled by user
            ' Cancelling leaves mlRange unchanged and shows nothing.
            frmInput.Dispose()
            Exit Sub
          End If

          'get input values
          mlRange = Val(frmInput(0))
          ' mlRange is a module field, so the value entered becomes the default offered on the
          ' next call.
          frmInput.Dispose()

          'loop through the items
          For u = 0 To .ItemCount - 1
            ' All three azimuth fields must be present for an item to be considered.
            If .ItemStatus(u, "") = clsItemList.Status.FinishedOK And .Item(u, "RESPONSE AZIMUTH") <> "" And .Item(u, "ITD TARGET AZIMUTH") <> "" And .Item(u, "ILD TARGET AZIMUTH") <> "" Then
              ' The range is applied to each target separately, so one item can count for one cue
              ' but not the other. With a range of 45, an ITD target of 60 and an ILD target of
              ' 30, only the ILD sum grows.
              If Math.Abs(Val(.Item(u, "ITD TARGET AZIMUTH"))) <= mlRange Then
                dblRMSITD = dblRMSITD + Math.Pow((Val(.Item(u, "RESPONSE AZIMUTH")) - Val(.Item(u, "ITD TARGET AZIMUTH"))), 2)
                lValidItemsITD = lValidItemsITD + 1
              End If
              If Math.Abs(Val(.Item(u, "ILD TARGET AZIMUTH"))) <= mlRange Then
                dblRMSILD = dblRMSILD + Math.Pow((Val(.Item(u, "RESPONSE AZIMUTH")) - Val(.Item(u, "ILD TARGET AZIMUTH"))), 2)
                lValidItemsILD = lValidItemsILD + 1
              End If
            End If
          Next u
          ' A cue with no valid items keeps a sum of 0 and is shown as 0 with a count of 0.
          If lValidItemsITD <> 0 Then dblRMSITD = Math.Sqrt(dblRMSITD / lValidItemsITD)
          If lValidItemsILD <> 0 Then dblRMSILD = Math.Sqrt(dblRMSILD / lValidItemsILD)

          MsgBox("ITD RMS Error:" & vbTab & Proc.TStr(Math.Round(dblRMSITD, 2)) & "° " & vbTab & "(" & Proc.TStr(lValidItemsITD) & " valid items)" & vbCrLf & _
                 "ILD RMS Error:" & vbTab & Proc.TStr(Math.Round(dblRMSILD, 2)) & "° " & vbTab & "(" & Proc.TStr(lValidItemsILD) & " valid items)", MsgBoxStyle.Information, "Show RMS Error")

        Case Else
          ' Any other experiment type ends at done with this message.
          sMsg = "Not implemented for this procedure and electric stimulation!"
          GoTo done
      End Select

    End With

    Exit Sub
done:
    If sMsg <> Nothing Then MsgBox(sMsg, MsgBoxStyle.Critical, "Plot Response Azimuths")
  End Sub

  'plot response azimuths
  Private Sub PlotResponseAzimuths()

    ' Sends scatter plots of response against target to STIM.Matlab: one figure for single-target
    ' types, two figures for two-target types.
    Dim sResponseAzi, sTargetAzi, sITDTargetAzi, sILDTargetAzi As String
    Dim s As String = Nothing
    Dim i As Integer

    sResponseAzi = Nothing

    'check if connected and Outputstable
    If gblnOutputStable = False Then
      s = "Not connected to Output (Matlab)!"
    Else

      With ItemList

        Select Case INISettings.glExpType

          ' Only FinishedOK items with a response are plotted. The target text is normalised
          ' through Val and TStr, while the response text is passed as it stands.
          Case 0, 1, 2, 6, 7, 8

            sTargetAzi = Nothing
            For i = 0 To .ItemCount - 1
              If .ItemStatus(i, "") = clsItemList.Status.FinishedOK Then
                If .Item(i, "RESPONSE AZIMUTH") <> "" Then
                  ' The first accepted item starts each list, and later items are appended with
                  ' commas, keeping the two vectors the same length.
                  If sResponseAzi = Nothing Then
                    sResponseAzi = .Item(i, "RESPONSE AZIMUTH")
                    sTargetAzi = Proc.TStr(Val(.Item(i, "TARGET AZIMUTH")))
                  Else
                    sResponseAzi = sResponseAzi & "," & .Item(i, "RESPONSE AZIMUTH")
                    sTargetAzi = sTargetAzi & "," & Proc.TStr(Val(.Item(i, "TARGET AZIMUTH")))
                  End If
                End If
              End If
            Next

            ' With no qualifying items, both vectors are empty.
            s = Matlab("figure; plot([" & sTargetAzi & "],[" & sResponseAzi & "],'*'); title('Response Azimuths'); xlabel('Target Azimuth [deg]'); ylabel('Response Azimuth [deg]'); grid on;")
            If Len(s) Then GoTo done

          Case 3, 4, 9, 10

            sITDTargetAzi = Nothing
            sILDTargetAzi = Nothing
            For i = 0 To .ItemCount - 1
              If .ItemStatus(i, "") = clsItemList.Status.FinishedOK Then
                If .Item(i, "RESPONSE AZIMUTH") <> "" Then
                  If sResponseAzi = Nothing Then
                    sResponseAzi = .Item(i, "RESPONSE AZIMUTH")
                    ' Both target columns are passed as raw text.
                    sITDTargetAzi = .Item(i, "ITD TARGET AZIMUTH")
                    sILDTargetAzi = .Item(i, "ILD TARGET AZIMUTH")
                  Else
                    sResponseAzi = sResponseAzi & "," & .Item(i, "RESPONSE AZIMUTH")
                    sITDTargetAzi = sITDTargetAzi & "," & .Item(i, "ITD TARGET AZIMUTH")
                    sILDTargetAzi = sILDTargetAzi & "," & .Item(i, "ILD TARGET AZIMUTH")
                  End If
                End If
              End If
            Next

            s = Matlab("figure; plot([" & sITDTargetAzi & "],[" & sResponseAzi & "],'*'); title('Response Azimuths (ITD)'); xlabel('ITD Target Azimuth [deg]'); ylabel('Response Azimuth [deg]'); grid on;")
            ' If the first plot returns text, the second figure is not drawn.
            If Len(s) Then GoTo done
            s = Matlab("figure; plot([" & sILDTargetAzi & "],[" & sResponseAzi & "],'*'); title('Response Azimuths (ILD)'); xlabel('ILD Target Azimuth [deg]'); ylabel('Response Azimuth [deg]'); grid on;")
            If Len(s) Then GoTo done

          Case Else
            s = "Not implemented for this procedure and electric stimulation!"
            GoTo done

        End Select

      End With

      Exit Sub

    End If

done:
    If s <> Nothing Then MsgBox(s, MsgBoxStyle.Critical, "Plot Response Azimuths")
  End Sub

  'plot trading ratio with constant ITD
  Private Sub PlotTradingRatioConstITD()

    ' Groups finished items by their ITD_T text and sends one PlotTradingRatio call per group,
    ' with the responses plotted against ILD_T. The parallel ss arrays always share the same upper
    ' bound, so index l addresses one group in all five.
    Dim ssITD() As String
    Dim t As Integer
    Dim ssAzi() As String
    Dim ssILD() As String
    Dim l As Integer
    Dim bAdded As Boolean
    Dim ssITDTargetAzi() As String
    Dim ssILDTargetAzi() As String
    Dim s As String = ""

    ssAzi = Nothing
    ssILD = Nothing
    ssITD = Nothing
    ssITDTargetAzi = Nothing
    ssILDTargetAzi = Nothing

    'check if connected and Outputstable
    If gblnOutputStable = False Then
      s = "Not connected to Output (Matlab)!"
    Else
      With ItemList
        ' bAdded records whether the row joined an existing group. When it stays False, a new
        ' group is created.
        For t = 0 To .ItemCount - 1
          bAdded = False
          If .ItemStatus(t, "") = clsItemList.Status.FinishedOK Then
            If .Item(t, "RESPONSE AZIMUTH") <> "" Then
              If Not ssITD Is Nothing Then
                For l = 0 To UBound(ssITD)
                  ' Groups are matched by exact text, so values that differ only in formatting,
                  ' such as "0.5" and ".5", form separate groups.
                  If .Item(t, "ITD_T") = ssITD(l) Then
                    If INISettings.gStimOutput = STIM.GENMODE.genAcoustical Then
                      ' Acoustic output uses the actual ILD, other output the nominal ILD; this
                      ' experiment presents the target's ILD as it is, ILD_T.
                      ssILD(l) = ssILD(l) & ";" & .Item(t, "ILD_T")
                    Else
                      ssILD(l) = ssILD(l) & ";" & .Item(t, "ILD_T")
                    End If
                    ' Responses are joined with ';' so the PlotTradingRatio call receives them as
                    ' a column vector.
                    ssAzi(l) = ssAzi(l) & ";" & .Item(t, "RESPONSE AZIMUTH")
                    bAdded = True
                    Exit For
                  End If
                Next l
              End If
              ' A new group grows all five arrays by one, and its first values are written at the
              ' new upper bound.
              If bAdded = False Then
                If ssITD Is Nothing Then
                  ReDim ssITD(0)
                  ReDim ssILD(0)
                  ReDim ssAzi(0)
                  ReDim ssITDTargetAzi(0)
                  ReDim ssILDTargetAzi(0)
                Else
                  ReDim Preserve ssITD(UBound(ssITD) + 1)
                  ReDim Preserve ssILD(UBound(ssILD) + 1)
                  ReDim Preserve ssAzi(UBound(ssAzi) + 1)
                  ReDim Preserve ssITDTargetAzi(UBound(ssITDTargetAzi) + 1)
                  ReDim Preserve ssILDTargetAzi(UBound(ssILDTargetAzi) + 1)
                End If
                ssITD(UBound(ssITD)) = .Item(t, "ITD_T")
                If INISettings.gStimOutput = STIM.GENMODE.genAcoustical Then
                  ssILD(UBound(ssILD)) = .Item(t, "ILD_T")
                Else
                  ssILD(UBound(ssILD)) = .Item(t, "ILD_T")
                End If
                ssAzi(UBound(ssAzi)) = .Item(t, "RESPONSE AZIMUTH")
                ' Two-target types read ITD TARGET AZIMUTH. Other types read TARGET AZIMUTH only
                ' for acoustical output; otherwise the whole plot is abandoned with a message.
                Select Case INISettings.glExpType
                  Case 3, 4, 9, 10
                    ssITDTargetAzi(UBound(ssITDTargetAzi)) = .Item(t, "ITD TARGET AZIMUTH")
                  Case Else
                    If INISettings.gStimOutput = STIM.GENMODE.genAcoustical Then
                      ssITDTargetAzi(UBound(ssITDTargetAzi)) = Proc.TStr(Val(.Item(t, "TARGET AZIMUTH")))
                    Else
                      s = "Not implemented for this procedure and electric stimulation!"
                      GoTo done
                    End If
                End Select
                ' The ILD_T of the first item in the group becomes the group's ILD reference
                ' value.
                ssILDTargetAzi(UBound(ssILDTargetAzi)) = .Item(t, "ILD_T")
              End If
            End If
          End If
        Next t
      End With

      ' No qualifying item leaves the arrays Nothing and produces the "No valid items." message.
      If ssITD Is Nothing Then
        s = "No valid items."
      Else
        For l = 0 To UBound(ssITD)
          ' Each group becomes its own call, ending with experiment constant 8. The loop stops at
          ' the first call that returns text.
          s = STIM.Matlab("PlotTradingRatio([" & ssAzi(l) & "],[" & ssILD(l) & "],'Trading Ratio - ITD: " & ssITD(l) & " ms','ILD [dB]','ITD: " & ssITD(l) & " ms', " & ssITDTargetAzi(l) & "," & ssILDTargetAzi(l) & "," & INISettings.gconstExp(8).varValue & ")")
          If Len(s) Then GoTo done
        Next l
        ' Leaves without a message once every group has been plotted.
        Exit Sub
      End If
    End If

done:
    If s <> Nothing Then MsgBox(s, MsgBoxStyle.Critical, "Plot Trading Ratio (Constant ITD)")

  End Sub

  'plot trading ratio with constant ILD
  Private Sub PlotTradingRatioConstILD()

    ' Mirrors the constant-ITD routine with the roles swapped: groups by ILD_T text and plots the
    ' responses against ITD_T per group.
    Dim ssITD() As String
    Dim t As Integer
    Dim ssAzi() As String
    Dim ssILD() As String
    Dim l As Integer
    Dim bAdded As Boolean
    Dim ssILDTargetAzi() As String
    Dim ssITDValue() As String
    Dim s As String = ""

    ssAzi = Nothing
    ssILD = Nothing
    ssITD = Nothing
    ssILDTargetAzi = Nothing
    ssITDValue = Nothing

    'check if connected and Outputstable
    If gblnOutputStable = False Then
      s = "Not connected to Output (Matlab)!"
    Else
      With ItemList
        For t = 0 To .ItemCount - 1
          bAdded = False
          If .ItemStatus(t, "") = clsItemList.Status.FinishedOK Then
            If .Item(t, "RESPONSE AZIMUTH") <> "" Then
              If Not ssILD Is Nothing Then
                For l = 0 To UBound(ssILD)
                  ' As in the ITD version, matching is by exact text, and the row is appended to
                  ' the first matching group.
                  If .Item(t, "ILD_T") = ssILD(l) Then
                    If INISettings.gStimOutput = STIM.GENMODE.genAcoustical Then
                      ssITD(l) = ssITD(l) & ";" & .Item(t, "ITD_T")
                    Else
                      ssITD(l) = ssITD(l) & ";" & .Item(t, "ITD_T")
                    End If
                    ssAzi(l) = ssAzi(l) & ";" & .Item(t, "RESPONSE AZIMUTH")
                    bAdded = True
                    Exit For
                  End If
                Next l
              End If
              If bAdded = False Then
                If ssILD Is Nothing Then
                  ReDim ssILD(0)
                  ReDim ssITD(0)
                  ReDim ssAzi(0)
                  ReDim ssILDTargetAzi(0)
                  ReDim ssITDValue(0)
                Else
                  ReDim Preserve ssILD(UBound(ssILD) + 1)
                  ReDim Preserve ssITD(UBound(ssITD) + 1)
                  ReDim Preserve ssAzi(UBound(ssAzi) + 1)
                  ReDim Preserve ssILDTargetAzi(UBound(ssILDTargetAzi) + 1)
                  ReDim Preserve ssITDValue(UBound(ssITDValue) + 1)
                End If
                ssILD(UBound(ssILD)) = .Item(t, "ILD_T")
                If INISettings.gStimOutput = STIM.GENMODE.genAcoustical Then
                  ssITD(UBound(ssITD)) = .Item(t, "ITD_T")
                Else
                  ssITD(UBound(ssITD)) = .Item(t, "ITD_T")
                End If
                ssAzi(UBound(ssAzi)) = .Item(t, "RESPONSE AZIMUTH")
                Select Case INISettings.glExpType
                  ' The group's target azimuth is taken from the first item that created the
                  ' group.
                  Case 3, 4, 9, 10
                    ssILDTargetAzi(UBound(ssILDTargetAzi)) = .Item(t, "ILD TARGET AZIMUTH")
                  Case Else
                    If INISettings.gStimOutput = STIM.GENMODE.genAcoustical Then
                      ssILDTargetAzi(UBound(ssILDTargetAzi)) = Proc.TStr(Val(.Item(t, "TARGET AZIMUTH")))
                    Else
                      s = "Not implemented for this procedure and electric stimulation!"
                      GoTo done
                    End If
                End Select
                ' Stores the first item's ITD_T as the group's ITD reference value.
                ssITDValue(UBound(ssITDValue)) = .Item(t, "ITD_T")
              End If
            End If
          End If
        Next t
      End With

      If ssILD Is Nothing Then
        s = "No valid items."
      Else
        For l = 0 To UBound(ssILD)
          ' One call per ILD group; the first call that returns text stops the loop and is shown
          ' at done.
          s = STIM.Matlab("PlotTradingRatio([" & ssAzi(l) & "],[" & ssITD(l) & "],'Trading Ratio - ILD: " & ssILD(l) & " dB','ITD [ms]','ILD: " & ssILD(l) & " dB', " & ssILDTargetAzi(l) & "," & ssITDValue(l) & "," & INISettings.gconstExp(8).varValue & ")")
          If Len(s) Then GoTo done
        Next l
        Exit Sub
      End If
    End If

done:
    If s <> Nothing Then MsgBox(s, MsgBoxStyle.Critical, "Plot Trading Ratio (Constant ITD)")

  End Sub

End Module
