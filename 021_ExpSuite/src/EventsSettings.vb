Option Explicit On
Option Strict On

Module EventsSettings

	''' <summary>
	''' Experiment type and output last applied by OnSet. They are compared with glExpType and
	''' gStimOutput to decide whether the item list columns must be rebuilt.
	''' </summary>
	Private mlExpType As Integer
	''' <summary>
	''' Pending values from the settings dialog, set by OnExpTypeChange and OnOutputDeviceChange and
	''' passed to UpdatePar. Nothing in this module copies them to or from the applied pair.
	''' </summary>
	Private mlExpTypeTemp As Integer
	''' <summary>
	''' Together with mlExpType's default of 0, this start value means that a first OnSet with type
	''' 0 and acoustic output finds no difference, so it leaves the item list columns as they
	''' already are and goes straight on to the file load and the checks.
	''' </summary>
	Private mStimOutput As STIM.GENMODE = STIM.GENMODE.genAcoustical
	''' <summary>
	''' Only OnOutputDeviceChange writes this field, and only OnExpTypeChange reads it, as the
	''' output it passes to UpdatePar. OnSet reads gStimOutput instead, so this value shapes the
	''' constant and variable definitions but never the item list columns.
	''' </summary>
	Private mStimOutputTemp As STIM.GENMODE = STIM.GENMODE.genAcoustical
	''' <summary>
	''' Rows and columns of the parameter file as read by CSVParser.ReadArr in OnSet.
	''' </summary>
	Public szCLMParameters(,) As String = Nothing

	''' <summary>
	''' Hides the frequency, bandwidth, THR, MCL and phase-duration fields, and sets the tooltips
	''' for amplitude and SPL offset.
	''' </summary>
	Public Sub OnLoad()
		' Only Visible, Text and tooltips are changed here, and no code in this module sets any of
		' these controls visible again. The frequency, bandwidth, THR, MCL and phase-duration
		' fields therefore stay hidden whichever type or output is chosen later.
		With frmSettings
			.txtCenterFreqL.Visible = False
			.txtCenterFreqR.Visible = False
			.lblCenterFreq.Visible = False

			.txtBandwidthL.Visible = False
			.txtBandwidthR.Visible = False
			.lblBandwidth.Visible = False

			.txtTHRL.Visible = False
			.txtTHRR.Visible = False
			.lblTHR.Visible = False

			.txtMCLL.Visible = False
			.txtMCLR.Visible = False
			.lblMCL.Visible = False

			' The same amplitude tooltip text is attached to both side fields and to their label,
			' so it appears wherever the pointer rests on that row.
			.ToolTip1.SetToolTip(.txtAmpL, "Amplitude for acoustic feedback!")
			.ToolTip1.SetToolTip(.txtAmpR, "Amplitude for acoustic feedback!")
			.ToolTip1.SetToolTip(.lblAmp, "Amplitude for acoustic feedback!")
			' The range of 0 or more named in these three tooltips is hint text only; nothing in
			' this module reads the SPL offset fields or limits what is typed into them.
			.ToolTip1.SetToolTip(.lblSPLOffset, "Signal amplitude will be reduced by ... dB!" & ControlChars.NewLine & "Values >= 0 allowed.")
			.ToolTip1.SetToolTip(.txtSPLOffsetL, "Signal amplitude LEFT will be reduced by ... dB!" & ControlChars.NewLine & "Values >= 0 allowed.")
			.ToolTip1.SetToolTip(.txtSPLOffsetR, "Signal amplitude RIGHT will be reduced by ... dB!" & ControlChars.NewLine & "Values >= 0 allowed.")

			.txtPhDurL.Visible = False
			.txtPhDurR.Visible = False
			' The phase-duration label keeps its place with new text, while its two fields and the
			' side and quantized labels are hidden, so the row reads as unused instead of
			' vanishing from the dialog.
			.lblPhDur.Text = "PhDur not used"
			.lblPhDurQuantized.Visible = False
			.lblPhDurL.Visible = False
			.lblPhDurR.Visible = False
		End With
	End Sub

	''' <summary>
	''' Applies the chosen settings. It rebuilds the result columns and result-list actions when the
	''' type or output changed, loads the parameter file where needed, and warns about unsupported
	''' combinations or mismatched value counts. The file load and the checks run on every call,
	''' even when the columns were not rebuilt.
	''' </summary>
	Public Sub OnSet()

		' Receives the result of CheckVariables near the end of OnSet; an empty string there means
		' no message box is shown.
		Dim szEMsg As String
		' Load message of the type 5 block. It is kept apart from the one below, although both
		' blocks read the same file and at most one of them runs per call, since one block
		' excludes type 5 and the other requires it.
		Dim szEMsgCLMFile As String
		' Load message of the block for electrical output with any type other than 2, 5 and 8.
		Dim szEMsgLRTCLMFile As String

		' Columns are rebuilt only when the experiment type or stimulation output differs from the
		' pair last applied; otherwise the existing columns stay as they are. The applied pair
		' starts as type 0 with acoustic output.
		If mlExpType <> glExpType Or mStimOutput <> gStimOutput Then
			' Every column change in OnSet goes through this shared item list. For a glExpType
			' outside 0 to 10 none of the cases below match, so no Reset runs and the common
			' columns after the Select are appended to whatever columns already exist.
			With FWintern.ItemList
				' For each pair of types (0/6, 1/7, 2/8, 3/9, 4/10) the higher one adds Band and
				' Level columns for acoustic output, and the Repetitions column below. Each case
				' begins with Reset and the Index column.
				Select Case glExpType
					' Type 0 with acoustic output ends with 10 columns: Index, ITD, ILD, Target
					' Azimuth, Actual Level, Actual ITD, Actual ILD, Response Azimuth, Response
					' Time and Description. Type 6 adds Band, Level and Repetitions, giving 13.
					Case 0, 6
						.Reset()
						' AddCol takes a name, flags, a unit and two limits. The limits are given
						' as 0, 0 in columns that carry neither the minimum nor the maximum flag,
						' as for this index column.
						.AddCol("Index", clsItemList.ItemListFlags.ifIndex, "", 0, 0)

						' Only genAcoustical takes the first branch; any other output value falls
						' to Case Else and gets the electrical columns.
						Select Case gStimOutput
                            Case STIM.GENMODE.genAcoustical
                                ' glExpType can only be 0 or 6 in this case, so this test picks
                                ' the band variant.
                                If glExpType = 6 Then
                                    ' The Band column range of -1 to 4 matches the limits of the
                                    ' Band variable set in UpdatePar.
                                    .AddCol("Band", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "", -1, 4)
                                    ' Band and Level come straight after Index, so for type 6
                                    ' every later column sits two places further right than for
                                    ' type 0, and code that reads columns by position must allow
                                    ' for that shift.
                                    .AddCol("Level", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNegative, "dB", 0, 0)
                                End If
                                .AddCol("ITD", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
                                .AddCol("ILD", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNegative, "dB", 0, 0)
                                ' The Target Azimuth range of -360 to 360 degrees allows a full
                                ' turn in either direction; the same range is used for every
                                ' azimuth column in OnSet except Response Azimuth, which has no
                                ' limits.
                                .AddCol("Target Azimuth", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "deg", -360, 360)
                                ' Actual Level, Actual ITD and Actual ILD exist only in the
                                ' acoustic layouts; the electrical layouts record electrode
                                ' numbers and amplitudes in their place.
                                .AddCol("Actual Level", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNegative, "dB", 0, 0)
                                .AddCol("Actual ITD", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
                                .AddCol("Actual ILD", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNegative, "dB", 0, 0)
                            ' Electrical columns put ILD in "cu" without ifNegative, and add
                            ' electrode numbers 0 to 12 and amplitudes for each side. There are no
                            ' Band or Level columns, even for the higher types.
                            Case Else   ' genElectricalRIB2
                                szEMsg = Nothing
                                .AddCol("ITD", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
                                ' ILD is in cu here rather than dB, the same unit UpdatePar gives
                                ' constant 3 for electrical output.
                                .AddCol("ILD", clsItemList.ItemListFlags.ifNumeric, "cu", 0, 0)
                                .AddCol("Target Azimuth", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "deg", -360, 360)
                                ' The electrode columns are integers limited to 0 to 12, one for
                                ' each side.
                                .AddCol("El L", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "", 0, 12)
                                .AddCol("El R", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "", 0, 12)
                                ' The amplitude columns have no limits and no negative flag,
                                ' unlike the electrode columns before them.
                                .AddCol("Amp L", clsItemList.ItemListFlags.ifNumeric, "cu", 0, 0)
                                .AddCol("Amp R", clsItemList.ItemListFlags.ifNumeric, "cu", 0, 0)
                        End Select
						' Semicolon-separated action names for the result list. The set differs
						' per type: 0/6 have no Plot RMS Error, 2/8 have no bias actions, and 5
						' adds Show Results.
						frmMain.SetResultList("Plot Trading Ratio (Constant ITD);Plot Trading Ratio (Constant ILD);Plot Response Azimuths;Close All Figures;Set Tracker Offsets;Tracker Test;Test warning tone for 'out of reference';Show RMS Error;Show Bias;Plot Bias")

					' Same layout as types 0 and 6 with one extra ILD Azimuth column after Target
					' Azimuth: acoustic type 1 ends with 11 columns and type 7 with 14.
					Case 1, 7
						.Reset()
						.AddCol("Index", clsItemList.ItemListFlags.ifIndex, "", 0, 0)

						Select Case gStimOutput
                            Case STIM.GENMODE.genAcoustical
                                ' Within this case only type 7 gets the Band and Level columns.
                                If glExpType = 7 Then
                                    .AddCol("Band", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "", -1, 4)
                                    .AddCol("Level", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNegative, "dB", 0, 0)
                                End If
                                .AddCol("ITD", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
                                .AddCol("ILD", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNegative, "dB", 0, 0)
                                .AddCol("Target Azimuth", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "deg", -360, 360)
                                ' This column lines up with variable 3, which UpdatePar names ILD
                                ' Azimuth and enables for types 1 and 7.
                                .AddCol("ILD Azimuth", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "deg", -360, 360)
                                .AddCol("Actual Level", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNegative, "dB", 0, 0)
                                .AddCol("Actual ITD", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
                                .AddCol("Actual ILD", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNegative, "dB", 0, 0)
                            Case Else   ' genElectricalRIB2
                                szEMsg = Nothing
                                .AddCol("ITD", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
                                .AddCol("ILD", clsItemList.ItemListFlags.ifNumeric, "cu", 0, 0)
                                .AddCol("Target Azimuth", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "deg", -360, 360)
                                ' The electrical layout keeps ILD Azimuth, so electrical types 1
                                ' and 7 differ from electrical types 0 and 6 only by this column.
                                .AddCol("ILD Azimuth", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "deg", -360, 360)
                                .AddCol("El L", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "", 0, 12)
                                .AddCol("El R", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "", 0, 12)
                                .AddCol("Amp L", clsItemList.ItemListFlags.ifNumeric, "cu", 0, 0)
                                .AddCol("Amp R", clsItemList.ItemListFlags.ifNumeric, "cu", 0, 0)
                        End Select
						' Eleven actions, the same list as types 3, 4, 9 and 10: both
						' trading-ratio plots, response azimuths, closing figures, tracker offsets
						' and test, the warning tone, showing and plotting the RMS error, and
						' showing and plotting the bias.
						frmMain.SetResultList("Plot Trading Ratio (Constant ITD);Plot Trading Ratio (Constant ILD);Plot Response Azimuths;Close All Figures;Set Tracker Offsets;Tracker Test;Test warning tone for 'out of reference';Show RMS Error;Plot RMS Error;Show Bias;Plot Bias")

					' There is no branch on the output here: types 2 and 8 always get acoustic
					' columns, and the electrical combination is warned about at the end of OnSet.
					Case 2, 8
						' Reset comes first here as in every case, so type 2 with electrical
						' output still starts from an empty list before the acoustic columns are
						' added.
						.Reset()
						.AddCol("Index", clsItemList.ItemListFlags.ifIndex, "", 0, 0)

						' Only type 8 in this case gets Band and Level, giving 14 columns in the
						' end against 11 for type 2.
						If glExpType = 8 Then
							.AddCol("Band", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "", -1, 4)
							.AddCol("Level", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNegative, "dB", 0, 0)
						End If
						.AddCol("ITD", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
						.AddCol("ILD", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNegative, "dB", 0, 0)
						.AddCol("Target Azimuth", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "deg", -360, 360)
						' This column lines up with variable 3, which UpdatePar names ITD Azimuth
						' and enables for types 2 and 8.
						.AddCol("ITD Azimuth", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "deg", -360, 360)
						.AddCol("Actual Level", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNegative, "dB", 0, 0)
						.AddCol("Actual ITD", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
						.AddCol("Actual ILD", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNegative, "dB", 0, 0)
						' Nine actions: the list used for types 1 and 7 without Show Bias and Plot
						' Bias.
						frmMain.SetResultList("Plot Trading Ratio (Constant ITD);Plot Trading Ratio (Constant ILD);Plot Response Azimuths;Close All Figures;Set Tracker Offsets;Tracker Test;Test warning tone for 'out of reference';Show RMS Error;Plot RMS Error")

					' These four types record separate ITD and ILD target azimuths in place of a
					' single Target Azimuth. In UpdatePar, variable 3 is disabled for all four of
					' them.
					Case 3, 4, 9, 10
						.Reset()
						.AddCol("Index", clsItemList.ItemListFlags.ifIndex, "", 0, 0)

						Select Case gStimOutput
							Case STIM.GENMODE.genAcoustical
								' Both band types are named because this case also covers types 3
								' and 4, which get neither column.
								If (glExpType = 9) Or (glExpType = 10) Then
									.AddCol("Band", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "", -1, 4)
									.AddCol("Level", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNegative, "dB", 0, 0)
								End If
                                .AddCol("ITD", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
                                .AddCol("ILD", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNegative, "dB", 0, 0)
                                ' Acoustic type 3 or 4 ends with 11 columns and type 9 or 10 with
                                ' 14, the same counts as types 1 and 7.
                                .AddCol("ITD Target Azimuth", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "deg", -360, 360)
                                .AddCol("ILD Target Azimuth", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "deg", -360, 360)
                                .AddCol("Actual Level", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNegative, "dB", 0, 0)
                                .AddCol("Actual ITD", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
                                .AddCol("Actual ILD", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifNegative, "dB", 0, 0)
                            Case Else   ' genElectricalRIB2
                                szEMsg = Nothing
                                .AddCol("ITD", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
                                .AddCol("ILD", clsItemList.ItemListFlags.ifNumeric, "cu", 0, 0)
                                ' The electrical layout keeps both target azimuth columns but,
                                ' like every electrical layout, has no Band, Level or Actual
                                ' columns.
                                .AddCol("ITD Target Azimuth", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "deg", -360, 360)
                                .AddCol("ILD Target Azimuth", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "deg", -360, 360)
                                .AddCol("El L", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "", 0, 12)
                                .AddCol("El R", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "", 0, 12)
                                .AddCol("Amp L", clsItemList.ItemListFlags.ifNumeric, "cu", 0, 0)
                                .AddCol("Amp R", clsItemList.ItemListFlags.ifNumeric, "cu", 0, 0)
						End Select
						' Same eleven actions as types 1 and 7.
						frmMain.SetResultList("Plot Trading Ratio (Constant ITD);Plot Trading Ratio (Constant ILD);Plot Response Azimuths;Close All Figures;Set Tracker Offsets;Tracker Test;Test warning tone for 'out of reference';Show RMS Error;Plot RMS Error;Show Bias;Plot Bias")

					' Type 5 always gets electrical columns, whatever the output, and ILD uses the
					' unit "% DR" here.
					Case 5
						' Type 5 ends with 10 columns: Index, ITD, ILD, El L, El R, Amp L, Amp R,
						' Response Azimuth, Response Time and Description. It is the only layout
						' without any target azimuth column.
						.Reset()
						.AddCol("Index", clsItemList.ItemListFlags.ifIndex, "", 0, 0)

                        .AddCol("ITD", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
                        .AddCol("ILD", clsItemList.ItemListFlags.ifNumeric, "% DR", 0, 0)
                        .AddCol("El L", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "", 0, 12)
                        .AddCol("El R", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMinimumDefined Or clsItemList.ItemListFlags.ifMaximumDefined, "", 0, 12)
                        .AddCol("Amp L", clsItemList.ItemListFlags.ifNumeric, "cu", 0, 0)
                        .AddCol("Amp R", clsItemList.ItemListFlags.ifNumeric, "cu", 0, 0)

						' Show Results takes the place of Plot RMS Error, keeping the list at
						' eleven actions.
						frmMain.SetResultList("Plot Trading Ratio (Constant ITD);Plot Trading Ratio (Constant ILD);Plot Response Azimuths;Close All Figures;Set Tracker Offsets;Tracker Test;Test warning tone for 'out of reference';Show RMS Error;Show Results;Show Bias;Plot Bias")

				End Select

				' These columns follow the type-specific ones for every type, and Description is
				' always last.
				.AddCol("Response Azimuth", clsItemList.ItemListFlags.ifNumeric, "deg", 0, 0)
				' Response Time is numeric in ms, with no limits and no negative flag.
				.AddCol("Response Time", clsItemList.ItemListFlags.ifNumeric, "ms", 0, 0)
				' Repetitions is added for types 6 to 10 only, between Response Time and
				' Description.
				If glExpType > 5 Then .AddCol("Repetitions", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger, "", 0, 0)
				' Description is the only column flagged ifString; every other column except Index
				' is numeric.
				.AddCol("Description", clsItemList.ItemListFlags.ifString, "", 0, 0)
			End With

			' The pair is recorded only after a rebuild. After this block it equals glExpType and
			' gStimOutput, and the file checks below use it.
			mlExpType = glExpType
			mStimOutput = gStimOutput
		End If

		' Cleared on every call, so content from an earlier file is not kept, and it stays Nothing
		' when no file is loaded below.
		szCLMParameters = Nothing

		' Electrical output with types 0, 1, 3, 4, 6, 7, 9 and 10 reads the file named in constant
		' 9. UpdatePar makes that constant a file name for electrical output.
		If (((mlExpType = 0) Or (mlExpType = 1) Or (mlExpType = 3) Or (mlExpType = 4) Or (mlExpType = 6) Or (mlExpType = 7) Or (mlExpType = 9) Or (mlExpType = 10)) And mStimOutput = STIM.GENMODE.genElectricalRIB2) Then

            szEMsgLRTCLMFile = Nothing
            ' Nothing and the empty string are tested separately, and both lead to the same "not
            ' specified" message with nothing loaded.
            If gconstExp(9).varValue Is Nothing Then
                ' Concatenating Nothing with & adds an empty string, so the line where the path
                ' would stand is blank in this message.
                MsgBox("Parameter file is not specified:" & ControlChars.NewLine & gconstExp(9).varValue & ControlChars.NewLine & ControlChars.NewLine & "(Settings → Constants)", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, Title:="Parameter File")
            ElseIf gconstExp(9).varValue = "" Then
                MsgBox("Parameter file is not specified:" & ControlChars.NewLine & gconstExp(9).varValue & ControlChars.NewLine & ControlChars.NewLine & "(Settings → Constants)", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, Title:="Parameter File")
            ElseIf (Not My.Computer.FileSystem.FileExists(gconstExp(9).varValue)) Then
                ' FileExists also returns False for a path that names a folder, so that case gets
                ' this same "not existing" message.
                MsgBox("Parameter file is not existing:" & ControlChars.NewLine & gconstExp(9).varValue & ControlChars.NewLine & ControlChars.NewLine & "(Settings → Constants)", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, Title:="Parameter File")
            Else
                ' A new CSVParser is created for each load and goes out of scope when this block
                ' ends.
                Dim oCSVParser As New CSVParser
                ' The path is passed as varValue.ToString, while the checks above test varValue
                ' itself. szCLMParameters, cleared above, is the array handed in to receive the
                ' rows and columns.
                szEMsgLRTCLMFile = oCSVParser.ReadArr(gconstExp(9).varValue.ToString, szCLMParameters, Nothing)
                ' ReadArr reports failure by returning a non-empty message. Len of Nothing is 0,
                ' so a Nothing result counts as success.
                If Len(szEMsgLRTCLMFile) <> 0 Then
                    ' On failure the raw parser message goes to the status bar, and the message
                    ' box below shows it again under the path and the settings hint.
                    frmMain.SetStatus(szEMsgLRTCLMFile)
                    MsgBox("Parameter file could not be loaded:" & ControlChars.NewLine & ControlChars.NewLine & gconstExp(9).varValue & ControlChars.NewLine & ControlChars.NewLine & "(Settings → Constants)" & ControlChars.NewLine & ControlChars.NewLine & szEMsgLRTCLMFile & ControlChars.NewLine _
                           , MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, Title:="Parameter File")
                Else
                    ' On success only the status bar reports the import; no message box appears.
                    frmMain.SetStatus("ILD Parameter file imported: " & gconstExp(9).varValue)
                End If
            End If
        End If

        ' Type 5 reads the same file for either output, because its definitions in UpdatePar are
        ' always electrical.
        If (mlExpType = 5) Then

            szEMsgCLMFile = Nothing
            ' Same three checks and messages as the electrical block above, in the same order:
            ' Nothing, empty, then a path that is not an existing file.
            If gconstExp(9).varValue Is Nothing Then
                MsgBox("Parameter file is not specified:" & ControlChars.NewLine & gconstExp(9).varValue & ControlChars.NewLine & ControlChars.NewLine & "(Settings → Constants)", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, Title:="Parameter File")
            ElseIf gconstExp(9).varValue = "" Then
                MsgBox("Parameter file is not specified:" & ControlChars.NewLine & gconstExp(9).varValue & ControlChars.NewLine & ControlChars.NewLine & "(Settings → Constants)", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, Title:="Parameter File")
            ElseIf (Not My.Computer.FileSystem.FileExists(gconstExp(9).varValue)) Then
                MsgBox("Parameter file is not existing:" & ControlChars.NewLine & gconstExp(9).varValue & ControlChars.NewLine & ControlChars.NewLine & "(Settings → Constants)", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, Title:="Parameter File")
            Else
                Dim oCSVParser As New CSVParser
                ' Fills the same szCLMParameters array as the electrical block; only the message
                ' variable and the status text differ.
                szEMsgCLMFile = oCSVParser.ReadArr(gconstExp(9).varValue.ToString, szCLMParameters, Nothing)
                If Len(szEMsgCLMFile) <> 0 Then
                    frmMain.SetStatus(szEMsgCLMFile)
                    MsgBox("Parameter file could not be loaded:" & ControlChars.NewLine & ControlChars.NewLine & gconstExp(9).varValue & ControlChars.NewLine & ControlChars.NewLine & "(Settings → Constants)" & ControlChars.NewLine & ControlChars.NewLine & szEMsgCLMFile & ControlChars.NewLine _
                           , MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, Title:="Parameter File")
                Else
                    ' The status text says CLM here and ILD in the electrical block, though both
                    ' report the file named in constant 9.
                    frmMain.SetStatus("CLM Parameter file imported: " & gconstExp(9).varValue)
                End If
            End If
        End If

        ' This is only a warning, and the settings stay applied. Types 2 and 8 have only acoustic
        ' definitions, and type 5 has only electrical ones.
        If ((mlExpType = 2 Or mlExpType = 8) And (Not mStimOutput = STIM.GENMODE.genAcoustical)) Or (mlExpType = 5 And mStimOutput = STIM.GENMODE.genAcoustical) Then
            ' Not applies after the comparison, so types 2 and 8 warn for any output other than
            ' acoustic. The box has only an OK button and does not change any settings.
            MsgBox("Warning: Combination of Device Type and Experiment Type not supported (yet)!" & ControlChars.NewLine & "(Settings → General; Settings → Procedure)", MsgBoxStyle.Exclamation, Title:="Settings")
        End If
        ' Only types above 5 use Band. CheckVariables runs here without the band check, so only
        ' the count rule is enforced.
        If mlExpType > 5 Then
            ' Called with the default bBandsCheck of False. For example, type 6 with 10 ITD
            ' values, the Band default 1;2;3;4 and the 40 default ILD values passes, while 9 ITD
            ' values would need 36 ILD values and produce the count message.
            szEMsg = CheckVariables()
            ' The caption names ILD values even when the message lists unset variables instead of
            ' a count error.
            If Not szEMsg = "" Then MsgBox(szEMsg, MsgBoxStyle.Exclamation, Title:="Number of ILD values.")
        End If

    End Sub

	''' <summary>
	''' Checks that ITD (gvarExp(0)), ILD (gvarExp(1)) and Band (gvarExp(4)) are set and that their
	''' counts fit together. Returns an empty string when everything fits, otherwise the messages
	''' joined by line breaks. bBandsCheck adds the rule that a negative Band needs Bands 1 to 4
	''' alongside it.
	''' </summary>
	Function CheckVariables(Optional bBandsCheck As Boolean = False) As String

		' Index over the Band list, shared by both loops below.
		Dim i As Integer
		' Holds only 0 or -1; it is a flag, not a count, because the loop stops at the first
		' negative Band value.
		Dim iNegativeCount As Integer

	   ' Messages accumulate here, each normally ending with a line break, and the function
	   ' returns the string as built.
	   Dim szEMsg As String = ""
        ' One flag per Band value 1 to 4. They start False and are set only by the second loop,
        ' which runs when bBandsCheck is True and a negative Band exists.
        Dim bBand1 As Boolean
        Dim bBand2 As Boolean
        Dim bBand3 As Boolean
        Dim bBand4 As Boolean

        iNegativeCount = 0

		' All three variables are tested before returning, so the message names every unset one,
		' not only the first.
		If IsNothing(gvarExp(0).varValue) Then
			szEMsg = szEMsg & "Variable " & gvarExp(0).szName & " not specified. (Settings → Variables)" & ControlChars.NewLine
		End If
		If IsNothing(gvarExp(1).varValue) Then
			szEMsg = szEMsg & "Variable " & gvarExp(1).szName & " not specified. (Settings → Variables)" & ControlChars.NewLine
		End If
		If IsNothing(gvarExp(4).varValue) Then
			szEMsg = szEMsg & "Variable " & gvarExp(4).szName & " not specified. (Settings → Variables)" & ControlChars.NewLine
		End If

		' Return here when any of the three lists is missing, so UBound below is never called on
		' Nothing.
		If Not szEMsg = "" Then
			CheckVariables = szEMsg
            Exit Function
		End If

        ' UBound gives the last index of the Band list, so a list of five values runs i from 0 to
        ' 4.
        For i = 0 To UBound(gvarExp(4).varValue)    ' Band may be used
            ' Val reads the leading number of each entry, so "-1" gives -1 and sets the flag,
            ' while "2" or "4" leave it at 0.
            If Val(gvarExp(4).varValue(i)) < 0 Then
                ' -1 only serves as a flag that at least one Band value is negative, and the loop
                ' stops at the first one found. Val gives 0 for text that does not start with a
                ' number, so such entries count as non-negative.
                iNegativeCount = -1
                Exit For
            End If
        Next

		' A single negative Band value anywhere in the list switches the whole check to the
		' reduced count below.
		If iNegativeCount < 0 Then
            ' When any Band value is negative, the required ILD count is the ITD count times
            ' UBound of Band, which is the Band count minus one. For example, 3 ITD values and
            ' Band "-1;1;2;3;4" (5 values, UBound 4) need exactly 3 × 4 = 12 ILD values. Only one
            ' Band value is discounted, however many are negative.
            If CInt((UBound(gvarExp(0).varValue) + 1) * UBound(gvarExp(4).varValue)) <> (UBound(gvarExp(1).varValue) + 1) Then
                ' Another example: 2 ITD values and Band "-1;2" (UBound 1) need 2 × 1 = 2 ILD
                ' values, so a list of 4 ILD values adds this message.
                szEMsg = szEMsg & "Number of " & gvarExp(1).szName & " values must be a product of " & ControlChars.NewLine & _
             "[" & gvarExp(0).szName & " count] * [" & gvarExp(4).szName & " count], ignoring negative Band values!" & ControlChars.NewLine & "(Settings → Variables)" & ControlChars.NewLine
            End If
            ' The rule that Bands 1 to 4 must accompany a negative Band runs only when negative
            ' values are present and the caller asked for it; the call in OnSet does not ask.
            If bBandsCheck Then
                For i = 0 To UBound(gvarExp(4).varValue)    ' Band may be used
                    ' Each entry is compared as a number, so "1" and "1.0" both set bBand1, and a
                    ' value given twice still sets just its one flag.
                    If Val(gvarExp(4).varValue(i)) = 1 Then
                        bBand1 = True
                    ElseIf Val(gvarExp(4).varValue(i)) = 2 Then
                        bBand2 = True
                    ElseIf Val(gvarExp(4).varValue(i)) = 3 Then
                        bBand3 = True
                    ElseIf Val(gvarExp(4).varValue(i)) = 4 Then
                        bBand4 = True
                    End If
                Next
                ' Only the values 1 to 4 set a flag, and other values and repeats are ignored. The
                ' message is added when any of the four is missing.
                If bBand1 = False Or bBand2 = False Or bBand3 = False Or bBand4 = False Then
                    ' The message starts with a line break, so after a count message, which ends
                    ' with one, an empty line separates the two. For example, Band "-1;1;2;3"
                    ' leaves bBand4 False and adds this message.
                    szEMsg = szEMsg & ControlChars.NewLine & "When Band: -1 is used, Bands 1-4 have also to be used!" & ControlChars.NewLine & "(Settings → Variables)"
                End If
            End If

        Else
            ' Without negative Band values every Band value counts. For example, 2 ITD values and
            ' Band "1;2;3;4" need exactly 2 × 4 = 8 ILD values. The test is for equality, so a
            ' larger multiple is reported too.
            If CInt((UBound(gvarExp(0).varValue) + 1) * (UBound(gvarExp(4).varValue) + 1)) <> (UBound(gvarExp(1).varValue) + 1) Then
                ' Example: 3 ITD values and Band "1;2" need exactly 6 ILD values; 5 values and 12
                ' values both fail the equality and add this message.
                szEMsg = szEMsg & "Number of " & gvarExp(1).szName & " values must be a product of " & ControlChars.NewLine & _
                 "[" & gvarExp(0).szName & " count] * [" & gvarExp(4).szName & " count]!" & ControlChars.NewLine & ControlChars.NewLine & "(Settings → Variables)" & ControlChars.NewLine
            End If


        End If


        ' When no rule failed this is still the empty string it started as, which OnSet tests
        ' against "".
        CheckVariables = szEMsg


	End Function

	''' <summary>
	''' Sets names, units, flags, limits and defaults of constants and variables for experiment type
	''' lNew and output lStimOutput. Each branch assigns only the fields it lists. Any field not
	''' assigned keeps what an earlier call set, so the result can depend on the order of type and
	''' output changes.
	''' </summary>
	Private Sub UpdatePar(lStimOutput As STIM.GENMODE, lOld As Integer, lNew As Integer)

		' The branch is chosen by lNew, and within most cases by lStimOutput. Constants 1, 6 and 8
		' are not touched in any branch, and the Band and Level variables 4 and 5 are set after
		' the Select for every lNew.
		Select Case lNew
			' In this case variables 0, 2 and 3 are written after the output branch and come out
			' the same for both outputs; only the constants and variable 1 depend on lStimOutput.
			Case 0, 6
				Select Case lStimOutput
                        Case STIM.GENMODE.genAcoustical
                            ' Within this case, lNew > 5 means type 6. The frequency and level
                            ' constants are disabled, and the Band and Level variables set at the
                            ' end of this method are enabled instead.
                            If lNew > 5 Then
                                ' For type 6 only name, description and flags change; the unit and
                                ' limits keep what an earlier call gave, for example Hz from a
                                ' type 0 call.
                                With gconstExp(0)
                                    .szName = "not used"
                                    .szDescription = "Constant is not used in this procedure."
                                    .Flags = FWintern.VariableFlags.vfDisabled
                                End With

                                With gconstExp(2)
                                    .szName = "not used"
                                    .szDescription = "Constant is not used in this procedure."
                                    .Flags = FWintern.VariableFlags.vfDisabled
                                End With
                            Else
                                ' The flags are rebuilt for type 0, which replaces the disabled
                                ' state a type 6 call left behind.
                                With gconstExp(0)
                                    .szName = "Frequency"
                                    .szUnit = "Hz"
                                    .szDescription = "Sets the frequency of the cosine signal."
                                    ' dMin is not assigned here and keeps the value the constant
                                    ' already holds.
                                    .Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                                End With
                                With gconstExp(2)
                                    .szName = "Level"
                                    .szDescription = "Sets the level of the cosine signal. Level roving will be applied to the level."
                                    .szUnit = "db FS"
                                    .Flags = FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                                    ' The Level constant's default is written to varDefault as the
                                    ' string "-18", while the variables in this method write
                                    ' szDefault.
                                    .varDefault = "-18"
                                    ' The limits of -200 to 200 are set only in the non-band
                                    ' acoustic branches; the band types and the electrical
                                    ' branches leave them as they were.
                                    .dMax = 200
                                    .dMin = -200
                                End With
                            End If
                            ' Only the unit of constant 3 depends on the output: dB in every
                            ' acoustic branch, cu in every electrical branch and in type 5. Its
                            ' name and flags are never set here.
                            gconstExp(3).szUnit = "dB"
                            ' Constant 4 is ITD Roving in microseconds for acoustic output and
                            ' Number of Trapezoids without a unit for electrical output; both
                            ' carry a minimum of 0.
                            With gconstExp(4)
                                .szName = "ITD Roving"
                                .szDescription = "Sets the ITD roving: A random offset from [-ITD Roving/2] to [+ITD Roving/2] will be added to the ITD value."
                                .szUnit = "us"
                                .Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                                .dMin = 0
                            End With
                            ' Constants 5 and 7 are enabled here, 7 as an integer with both
                            ' limits. Every electrical branch and type 5 disable both.
                            gconstExp(5).Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                            gconstExp(7).Flags = FWintern.VariableFlags.vfInteger Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfNumeric
                            ' Constant 9 is a file name only for electrical output and for type 5,
                            ' which matches where OnSet loads it.
                            gconstExp(9).Flags = FWintern.VariableFlags.vfDisabled
                            ' Constant 10 is disabled for types 0, 6 and 5, and is an integer with
                            ' a minimum for the other types.
                            gconstExp(10).Flags = FWintern.VariableFlags.vfDisabled

                            ' Name, default and unit of the ILD variable are written on each
                            ' acoustic call, so switching back from electrical output restores
                            ' them after the electrical branch renamed the variable.
                            With gvarExp(1)
                                .szName = "ILD"
                                ' The default ILD list has 40 entries: 20 positive values, then
                                ' the same magnitudes negated in reverse order. With the default
                                ' Band "1;2;3;4", CheckVariables accepts this list only when there
                                ' are exactly 10 ITD values (10 × 4 = 40).
                                .szDefault = "19.4;18.6;16.3;13.2;11.4;10.3;9.56;9.3;9.15;8.66;7.87;6.72;5.41;4.09;3.01;2.1;1.35;0.9;0.45;0.23;-0.23;-0.45;-0.9;-1.35;-2.1;-3.01;-4.09;-5.41;-6.72;-7.87;-8.66;-9.15;-9.3;-9.56;-10.3;-11.4;-13.2;-16.3;-18.6;-19.40"
                                ' Types 0 to 5 allow negative ILD entries through vfNegative,
                                ' while the band types 6 to 10 set vfNumeric only.
                                If lNew = 0 Then
                                    ' Only types 0 and 6 reach this point, so one of these two
                                    ' branches always runs.
                                    .Flags = FWintern.VariableFlags.vfNegative Or FWintern.VariableFlags.vfNumeric
                                    .szDescription = "List of all ILD values. Negative values: to the left, positive values: to the right."
                                ElseIf lNew = 6 Then
                                    .Flags = FWintern.VariableFlags.vfNumeric
                                    .szDescription = "List of all ILD values. Negative values: to the left, positive values: to the right." & ControlChars.NewLine & "Must be a multiple of number of ITD and number of Band values, ignoring negative Band values!"
                                End If
                                .szUnit = "dB"
                            End With
                        ' For electrical output the ILD variable is disabled and the constants get
                        ' electrical meanings. Constant 0 gets a new name, unit and description
                        ' but keeps the flags set by earlier calls.
                        Case Else    ' genElectricalRIB2
                            ' The name changes to Pulse Period while the flags stay as earlier
                            ' calls left them: disabled after a type 6 acoustic call, enabled with
                            ' a minimum after a type 0 one.
                            With gconstExp(0)
                                .szName = "Pulse Period"
                                .szUnit = "us"
                                .szDescription = "Sets the pulse period of the signal."
                            End With
                            ' Constant 2 is disabled in every electrical branch and in type 5, and
                            ' among the acoustic branches only for the band types 6 to 10.
                            With gconstExp(2)
                                .Flags = FWintern.VariableFlags.vfDisabled
                                .szName = "not used"
                                .szDescription = "Constant is not used in this stimulation type."
                            End With
                            gconstExp(3).szUnit = "cu"
                            With gconstExp(4)
                                .szName = "Number of Trapezoids"
                                .szDescription = "Sets the number of trapezoids."
                                .szUnit = ""
                                .Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                                .dMin = 0
                            End With
                            ' Constants 5 and 7 are disabled for electrical output in every type.
                            gconstExp(5).Flags = FWintern.VariableFlags.vfDisabled
                            gconstExp(7).Flags = FWintern.VariableFlags.vfDisabled
                            gconstExp(9).Flags = FWintern.VariableFlags.vfFileName
                            gconstExp(10).Flags = FWintern.VariableFlags.vfDisabled

                            ' szDefault and szUnit keep their acoustic values here, because only
                            ' name, description and flags are replaced.
                            With gvarExp(1)
                                .szName = "not used"
                                .szDescription = "Not used in electric stimulation."
                                .Flags = FWintern.VariableFlags.vfDisabled
                            End With
                    End Select

                    ' The ITD settings are written after the output branch, so they are the same
                    ' for both outputs.
                    With gvarExp(0)
                        .szName = "ITD"
                        If lNew = 0 Then
                            .szDescription = "List of all ITD values. Negative values: to the left, positive values: to the right."
                        ElseIf lNew = 6 Then
                            .szDescription = "List of all ITD values. Negative values: to the left, positive values: to the right." & ControlChars.NewLine & "Number of ILD values must be a multiple of number of ITD and number of Band values, ignoring negative Band values!"
                        End If
                        .Flags = FWintern.VariableFlags.vfNumeric
                    End With
                    ' The Azimuth flags allow negatives and both limits, but dMin and dMax are not
                    ' assigned anywhere in this method, so the limits are whatever the variable
                    ' already holds.
                    With gvarExp(2)
                        .szName = "Azimuth"
                        .szDescription = "Sets the signal azimuth angle."
                        .Flags = FWintern.VariableFlags.vfNegative Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfNumeric
                    End With
                    With gvarExp(3)
                        .szName = "not used"
                        .szDescription = "Not used in this procedure."
                        .Flags = FWintern.VariableFlags.vfDisabled
                    End With
                ' Types 1 and 7 use variable 3 as ILD Azimuth, while types 0, 3, 4 and their band
                ' partners disable it.
                Case 1, 7
                    ' Same structure as types 0 and 6, but for type 7 constant 0 keeps the
                    ' Frequency name and is disabled only through its flags, instead of being
                    ' renamed "not used".
                    Select Case lStimOutput
                        Case STIM.GENMODE.genAcoustical
                            With gconstExp(0)
                                .szName = "Frequency"
                                .szUnit = "Hz"
                                .szDescription = "Sets the frequency of the cosine signal."
                                If lNew = 1 Then
                                    .Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                                ElseIf lNew = 7 Then
                                    .Flags = FWintern.VariableFlags.vfDisabled
                                End If
                            End With
                            ' Here lNew > 5 means type 7; type 1 gets the Level constant with
                            ' limits -200 to 200 and default -18.
                            With gconstExp(2)
                                If lNew > 5 Then
                                    .szName = "not used"
                                    .szDescription = "Constant is not used in this procedure."
                                    .Flags = FWintern.VariableFlags.vfDisabled
                                Else
                                    .szName = "Level"
                                    .szDescription = "Sets the level of the cosine signal. Level roving will be applied to the level."
                                    .szUnit = "db FS"
                                    .Flags = FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                                    .varDefault = "-18"
                                    .dMax = 200
                                    .dMin = -200
                                End If
                            End With
                            gconstExp(3).szUnit = "dB"
                            With gconstExp(4)
                                .szName = "ITD Roving"
                                .szDescription = "Sets the ITD roving: A random offset from [-ITD Roving/2] to [+ITD Roving/2] will be added to the ITD value."
                                .szUnit = "us"
                                .Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                                .dMin = 0
                            End With
                            gconstExp(5).Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                            gconstExp(7).Flags = FWintern.VariableFlags.vfInteger Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfNumeric
                            gconstExp(9).Flags = FWintern.VariableFlags.vfDisabled
                            ' Unlike types 0 and 6, constant 10 is an integer with a minimum for
                            ' both outputs, and the same holds for types 2, 3, 4 and their band
                            ' partners.
                            gconstExp(10).Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric Or FWintern.VariableFlags.vfInteger

                            With gvarExp(1)
                                .szName = "ILD"
                                .szDefault = "19.4;18.6;16.3;13.2;11.4;10.3;9.56;9.3;9.15;8.66;7.87;6.72;5.41;4.09;3.01;2.1;1.35;0.9;0.45;0.23;-0.23;-0.45;-0.9;-1.35;-2.1;-3.01;-4.09;-5.41;-6.72;-7.87;-8.66;-9.15;-9.3;-9.56;-10.3;-11.4;-13.2;-16.3;-18.6;-19.40"
                                .szUnit = "dB"
                                If lNew = 1 Then
                                    .Flags = FWintern.VariableFlags.vfNegative Or FWintern.VariableFlags.vfNumeric
                                    .szDescription = "List of all ILD values. Negative values: to the left, positive values: to the right."
                                ElseIf lNew = 7 Then
                                    .Flags = FWintern.VariableFlags.vfNumeric
                                    .szDescription = "List of all ILD values. Negative values: to the left, positive values: to the right." & ControlChars.NewLine & "Must be a multiple of number of ITD and number of Band values, ignoring negative Band values!"
                                End If
                            End With
                        Case Else   ' genElectricalRIB2
                            With gconstExp(0)
                                .szName = "Pulse Period"
                                .szUnit = "us"
                                .szDescription = "Sets the pulse period of the signal."
                            End With
                            With gconstExp(2)
                                .Flags = FWintern.VariableFlags.vfDisabled
                                .szName = "not used"
                                .szDescription = "Constant is not used in this stimlulation type."
                            End With
                            gconstExp(3).szUnit = "cu"
                            With gconstExp(4)
                                .szName = "Number of Trapezoids"
                                .szDescription = "Sets the number of trapezoids."
                                .szUnit = ""
                                .Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                                .dMin = 0
                            End With
                            gconstExp(5).Flags = FWintern.VariableFlags.vfDisabled
                            gconstExp(7).Flags = FWintern.VariableFlags.vfDisabled
                            gconstExp(9).Flags = FWintern.VariableFlags.vfFileName
                            gconstExp(10).Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric Or FWintern.VariableFlags.vfInteger

                            With gvarExp(1)
                                .szName = "not used"
                                .szDescription = "Not used in electric stimulation."
                                .Flags = FWintern.VariableFlags.vfDisabled
                            End With
                    End Select
                    With gvarExp(0)
                        .szName = "ITD"
                        If lNew = 1 Then
                            .szDescription = "List of all ITD values. Negative values: to the left, positive values: to the right."
                        ElseIf lNew = 7 Then
                            .szDescription = "List of all ITD values. Negative values: to the left, positive values: to the right." & ControlChars.NewLine & "Number of ILD values must be a multiple of number of ITD and number of Band values, ignoring negative Band values!"
                        End If
                        .Flags = FWintern.VariableFlags.vfNumeric
                    End With
                    With gvarExp(2)
                        .szName = "Azimuth"
                        ' The Azimuth description here mentions ILD values, as for types 3 and 9,
                        ' while types 2, 8, 4 and 10 mention ITD values in the same place.
                        .szDescription = "Sets the signal azimuth angle." & ControlChars.NewLine & "The first and last 7 azimuth values are ignored to create variations with neighbouring ILD values."
                        .Flags = FWintern.VariableFlags.vfNegative Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfNumeric
                    End With
                    ' Variable 3 is enabled with negatives and both flags for limits, matching the
                    ' ILD Azimuth column OnSet adds for these types.
                    With gvarExp(3)
                        .szName = "ILD Azimuth"
                        .szDescription = "Sets the ITD azimuth angle."
                        .Flags = FWintern.VariableFlags.vfNegative Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfNumeric
                    End With

                ' There is no branch on the output here, so definitions are always acoustic, and
                ' OnSet warns when electrical output is chosen with type 2 or 8.
                Case 2, 8
                    ' Types 2 and 8 do not depend on lStimOutput, so an output change from the
                    ' dialog rebuilds the same acoustic values.
                    With gconstExp(0)
                        .szName = "Frequency"
                        .szUnit = "Hz"
                        .szDescription = "Sets the frequency of the cosine signal."
                        If lNew = 2 Then
                            .Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                        ElseIf lNew = 8 Then
                            .Flags = FWintern.VariableFlags.vfDisabled
                        End If
                    End With
                    ' Type 8 disables the Level constant; the Level variable set after the Select
                    ' stands in its place, as for the other band types.
                    With gconstExp(2)
                        If lNew > 5 Then
                            .szName = "not used"
                            .szDescription = "Constant is not used in this procedure."
                            .Flags = FWintern.VariableFlags.vfDisabled
                        Else
                            .szName = "Level"
                            .szDescription = "Sets the level of the cosine signal. Level roving will be applied to the level."
                            .szUnit = "db FS"
                            .Flags = FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                            .varDefault = "-18"
                            .dMax = 200
                            .dMin = -200
                        End If
                    End With
                    gconstExp(3).szUnit = "dB"
                    With gconstExp(4)
                        .szName = "ITD Roving"
                        .szDescription = "Sets the ITD roving: A random offset from [-ITD Roving/2] to [+ITD Roving/2] will be added to the ITD value."
                        .szUnit = "us"
                        .Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                        .dMin = 0
                    End With
                    ' Unlike the other acoustic cases, constant 5 is disabled for types 2 and 8.
                    gconstExp(5).Flags = FWintern.VariableFlags.vfDisabled
                    gconstExp(7).Flags = FWintern.VariableFlags.vfInteger Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfNumeric
                    gconstExp(9).Flags = FWintern.VariableFlags.vfDisabled
                    gconstExp(10).Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric Or FWintern.VariableFlags.vfInteger

                    With gvarExp(0)
                        .szName = "ITD"
                        If lNew = 2 Then
                            .szDescription = "List of all ITD values. Negative values: to the left, positive values: to the right."
                        ElseIf lNew = 8 Then
                            .szDescription = "List of all ITD values. Negative values: to the left, positive values: to the right." & ControlChars.NewLine & "Number of ILD values must be a multiple of number of ITD and number of Band values, ignoring negative Band values!"
                        End If
                        .Flags = FWintern.VariableFlags.vfNumeric
                    End With
                    ' With no electrical branch, the ILD variable is never renamed "not used" for
                    ' types 2 and 8 and keeps its acoustic definition for every output.
                    With gvarExp(1)
                        .szName = "ILD"
                        .szDefault = "19.4;18.6;16.3;13.2;11.4;10.3;9.56;9.3;9.15;8.66;7.87;6.72;5.41;4.09;3.01;2.1;1.35;0.9;0.45;0.23;-0.23;-0.45;-0.9;-1.35;-2.1;-3.01;-4.09;-5.41;-6.72;-7.87;-8.66;-9.15;-9.3;-9.56;-10.3;-11.4;-13.2;-16.3;-18.6;-19.40"
                        .szUnit = "dB"
                        If lNew = 2 Then
                            .Flags = FWintern.VariableFlags.vfNegative Or FWintern.VariableFlags.vfNumeric
                            .szDescription = "List of all ILD values. Negative values: to the left, positive values: to the right."
                        ElseIf lNew = 8 Then
                            .Flags = FWintern.VariableFlags.vfNumeric
                            .szDescription = "List of all ILD values. Negative values: to the left, positive values: to the right." & ControlChars.NewLine & "Must be a multiple of number of ITD and number of Band values, ignoring negative Band values!"
                        End If
                    End With
                    With gvarExp(2)
                        .szName = "Azimuth"
                        .szDescription = "Sets the signal azimuth angle." & ControlChars.NewLine & "The first and last 7 azimuth values are ignored to create variations with neighbouring ITD values."
                        .Flags = FWintern.VariableFlags.vfNegative Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfNumeric
                    End With
                    ' Variable 3 is enabled as ITD Azimuth, matching the ITD Azimuth column OnSet
                    ' adds for these types.
                    With gvarExp(3)
                        .szName = "ITD Azimuth"
                        .szDescription = "Sets the ILD azimuth angle."
                        .Flags = FWintern.VariableFlags.vfNegative Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfNumeric
                    End With

                ' Types 3 and 9 follow the pattern of types 1 and 7 for the constants and the ILD
                ' variable, but variable 3 is disabled at the end of the case.
                Case 3, 9
                    Select Case lStimOutput
                        Case STIM.GENMODE.genAcoustical
                            With gconstExp(0)
                                .szName = "Frequency"
                                .szUnit = "Hz"
                                .szDescription = "Sets the frequency of the cosine signal."
                                If lNew = 3 Then
                                    .Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                                ElseIf lNew = 9 Then
                                    .Flags = FWintern.VariableFlags.vfDisabled
                                End If
                            End With
                            With gconstExp(2)
                                If lNew > 5 Then
                                    .szName = "not used"
                                    .szDescription = "Constant is not used in this procedure."
                                    .Flags = FWintern.VariableFlags.vfDisabled
                                Else
                                    .szName = "Level"
                                    .szDescription = "Sets the level of the cosine signal. Level roving will be applied to the level."
                                    .szUnit = "db FS"
                                    .Flags = FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                                    .varDefault = "-18"
                                    .dMax = 200
                                    .dMin = -200
                                End If
                            End With
                            gconstExp(3).szUnit = "dB"
                            With gconstExp(4)
                                .szName = "ITD Roving"
                                .szDescription = "Sets the ITD roving: A random offset from [-ITD Roving/2] to [+ITD Roving/2] will be added to the ITD value."
                                .szUnit = "us"
                                .Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                                .dMin = 0
                            End With
                            gconstExp(5).Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                            gconstExp(7).Flags = FWintern.VariableFlags.vfInteger Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfNumeric
                            gconstExp(9).Flags = FWintern.VariableFlags.vfDisabled
                            gconstExp(10).Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric Or FWintern.VariableFlags.vfInteger

                            With gvarExp(1)
                                .szName = "ILD"
                                .szDefault = "19.4;18.6;16.3;13.2;11.4;10.3;9.56;9.3;9.15;8.66;7.87;6.72;5.41;4.09;3.01;2.1;1.35;0.9;0.45;0.23;-0.23;-0.45;-0.9;-1.35;-2.1;-3.01;-4.09;-5.41;-6.72;-7.87;-8.66;-9.15;-9.3;-9.56;-10.3;-11.4;-13.2;-16.3;-18.6;-19.40"
                                .szUnit = "dB"
                                If lNew = 3 Then
                                    .Flags = FWintern.VariableFlags.vfNegative Or FWintern.VariableFlags.vfNumeric
                                    .szDescription = "List of all ILD values. Negative values: to the left, positive values: to the right."
                                ElseIf lNew = 9 Then
                                    .Flags = FWintern.VariableFlags.vfNumeric
                                    .szDescription = "List of all ILD values. Negative values: to the left, positive values: to the right." & ControlChars.NewLine & "Must be a multiple of number of ITD and number of Band values, ignoring negative Band values!"
                                End If
                            End With
                        Case Else    ' genElectricalRIB2
                            With gconstExp(0)
                                .szName = "Pulse Period"
                                .szUnit = "us"
                                .szDescription = "Sets the pulse period of the signal."
                            End With
                            With gconstExp(2)
                                .Flags = FWintern.VariableFlags.vfDisabled
                                .szName = "not used"
                                .szDescription = "Constant is not used in this stimlulation type."
                            End With
                            gconstExp(3).szUnit = "cu"
                            With gconstExp(4)
                                .szName = "Number of Trapezoids"
                                .szDescription = "Sets the number of trapezoids."
                                .szUnit = ""
                                .Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                                .dMin = 0
                            End With
                            gconstExp(5).Flags = FWintern.VariableFlags.vfDisabled
                            gconstExp(7).Flags = FWintern.VariableFlags.vfDisabled
                            gconstExp(9).Flags = FWintern.VariableFlags.vfFileName
                            gconstExp(10).Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric Or FWintern.VariableFlags.vfInteger

                            With gvarExp(1)
                                .szName = "not used"
                                .szDescription = "Not used in electric stimulation."
                                .Flags = FWintern.VariableFlags.vfDisabled
                            End With
                    End Select
                    With gvarExp(0)
                        .szName = "ITD"
                        If lNew = 3 Then
                            .szDescription = "List of all ITD values. Negative values: to the left, positive values: to the right."
                        ElseIf lNew = 9 Then
                            .szDescription = "List of all ITD values. Negative values: to the left, positive values: to the right." & ControlChars.NewLine & "Number of ILD values must be a multiple of number of ITD and number of Band values, ignoring negative Band values!"
                        End If
                        .Flags = FWintern.VariableFlags.vfNumeric
                    End With
                    With gvarExp(2)
                        .szName = "Azimuth"
                        .szDescription = "Sets the signal azimuth angle." & ControlChars.NewLine & "The first and last 7 azimuth values are ignored to create variations with neighbouring ILD values."
                        .Flags = FWintern.VariableFlags.vfNegative Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfNumeric
                    End With
                    With gvarExp(3)
                        .szName = "not used"
                        .szDescription = "Not used in this procedure."
                        .Flags = FWintern.VariableFlags.vfDisabled
                    End With
                ' Types 4 and 10 match types 3 and 9 except for the Azimuth description and for
                ' constant 2 in the electrical branch.
                Case 4, 10
                    Select Case lStimOutput
                        Case STIM.GENMODE.genAcoustical
                            With gconstExp(0)
                                .szName = "Frequency"
                                .szUnit = "Hz"
                                .szDescription = "Sets the frequency of the cosine signal."
                                If lNew = 4 Then
                                    .Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                                ElseIf lNew = 10 Then
                                    .Flags = FWintern.VariableFlags.vfDisabled
                                End If
                            End With
                            With gconstExp(2)
                                If lNew > 5 Then
                                    .szName = "not used"
                                    .szDescription = "Constant is not used in this procedure."
                                    .Flags = FWintern.VariableFlags.vfDisabled
                                Else
                                    .szName = "Level"
                                    .szDescription = "Sets the level of the cosine signal. Level roving will be applied to the level."
                                    .szUnit = "db FS"
                                    .Flags = FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                                    .varDefault = "-18"
                                    .dMax = 200
                                    .dMin = -200
                                End If
                            End With
                            gconstExp(3).szUnit = "dB"
                            With gconstExp(4)
                                .szName = "ITD Roving"
                                .szDescription = "Sets the ITD roving: A random offset from [-ITD Roving/2] to [+ITD Roving/2] will be added to the ITD value."
                                .szUnit = "us"
                                .Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                                .dMin = 0
                            End With
                            gconstExp(5).Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                            gconstExp(7).Flags = FWintern.VariableFlags.vfInteger Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfNumeric
                            gconstExp(9).Flags = FWintern.VariableFlags.vfDisabled
                            gconstExp(10).Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric Or FWintern.VariableFlags.vfInteger

                            With gvarExp(1)
                                .szName = "ILD"
                                .szDefault = "19.4;18.6;16.3;13.2;11.4;10.3;9.56;9.3;9.15;8.66;7.87;6.72;5.41;4.09;3.01;2.1;1.35;0.9;0.45;0.23;-0.23;-0.45;-0.9;-1.35;-2.1;-3.01;-4.09;-5.41;-6.72;-7.87;-8.66;-9.15;-9.3;-9.56;-10.3;-11.4;-13.2;-16.3;-18.6;-19.40"
                                .szUnit = "dB"
                                If lNew = 4 Then
                                    .Flags = FWintern.VariableFlags.vfNegative Or FWintern.VariableFlags.vfNumeric
                                    .szDescription = "List of all ILD values. Negative values: to the left, positive values: to the right."
                                ElseIf lNew = 10 Then
                                    .Flags = FWintern.VariableFlags.vfNumeric
                                    .szDescription = "List of all ILD values. Negative values: to the left, positive values: to the right." & ControlChars.NewLine & "Must be a multiple of number of ITD and number of Band values, ignoring negative Band values!"
                                End If
                            End With
                        Case Else    ' genElectricalRIB2
                            With gconstExp(0)
                                .szName = "Pulse Period"
                                .szUnit = "us"
                                .szDescription = "Sets the pulse period of the signal."
                            End With
                            ' Only the flags of constant 2 change here, so it keeps the name and
                            ' description from the previous call, for example Level after an
                            ' acoustic type 4 call.
                            gconstExp(2).Flags = FWintern.VariableFlags.vfDisabled
                            gconstExp(3).szUnit = "cu"
                            With gconstExp(4)
                                .szName = "Number of Trapezoids"
                                .szDescription = "Sets the number of trapezoids."
                                .szUnit = ""
                                .Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                                .dMin = 0
                            End With
                            gconstExp(5).Flags = FWintern.VariableFlags.vfDisabled
                            gconstExp(7).Flags = FWintern.VariableFlags.vfDisabled
                            gconstExp(9).Flags = FWintern.VariableFlags.vfFileName
                            gconstExp(10).Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric Or FWintern.VariableFlags.vfInteger

                            With gvarExp(1)
                                .szName = "not used"
                                .szDescription = "Not used in electric stimulation."
                                .Flags = FWintern.VariableFlags.vfDisabled
                            End With
                    End Select
                    With gvarExp(0)
                        .szName = "ITD"
                        If lNew = 4 Then
                            .szDescription = "List of all ITD values. Negative values: to the left, positive values: to the right."
                        ElseIf lNew = 10 Then
                            .szDescription = "List of all ITD values. Negative values: to the left, positive values: to the right." & ControlChars.NewLine & "Number of ILD values must be a multiple of number of ITD and number of Band values, ignoring negative Band values!"
                        End If
                        .Flags = FWintern.VariableFlags.vfNumeric
                    End With
                    With gvarExp(2)
                        .szName = "Azimuth"
                        .szDescription = "Sets the signal azimuth angle." & ControlChars.NewLine & "The first and last 7 azimuth values are ignored to create variations with neighbouring ITD values."
                        .Flags = FWintern.VariableFlags.vfNegative Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfNumeric
                    End With
                    With gvarExp(3)
                        .szName = "not used"
                        .szDescription = "Not used in this procedure."
                        .Flags = FWintern.VariableFlags.vfDisabled
                    End With

                ' Type 5 gets electrical constants for either output and disables variables 0 to
                ' 3. OnSet runs CheckVariables only for types above 5, so type 5 is never checked.
                Case 5
                    ' These constant settings match the electrical branches of the other types,
                    ' except that constant 10 is disabled, as for types 0 and 6.
                    With gconstExp(0)
                        .szName = "Pulse Period"
                        .szUnit = "us"
                        .szDescription = "Sets the pulse period of the signal."
                    End With
                    With gconstExp(2)
                        .Flags = FWintern.VariableFlags.vfDisabled
                        .szName = "not used"
                        .szDescription = "Constant is not used in this stimlulation type."
                    End With
                    gconstExp(3).szUnit = "cu"
                    With gconstExp(4)
                        .szName = "Number of Trapezoids"
                        .szDescription = "Sets the number of trapezoids."
                        .szUnit = ""
                        .Flags = FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfNumeric
                        .dMin = 0
                    End With
                    gconstExp(5).Flags = FWintern.VariableFlags.vfDisabled
                    gconstExp(7).Flags = FWintern.VariableFlags.vfDisabled
                    gconstExp(9).Flags = FWintern.VariableFlags.vfFileName
                    gconstExp(10).Flags = FWintern.VariableFlags.vfDisabled

                    ' Together with the code after the Select, variables 0 to 5 are all disabled
                    ' for type 5, so no ITD, ILD, azimuth, Band or Level list is offered.
                    With gvarExp(0)
                        .szName = "not used"
                        .szDescription = "Not used in this procedure."
                        .Flags = FWintern.VariableFlags.vfDisabled
                    End With
                    With gvarExp(1)
                        .szName = "not used"
                        .szDescription = "Not used in this procedure."
                        .Flags = FWintern.VariableFlags.vfDisabled
                    End With
                    With gvarExp(2)
                        .szName = "not used"
                        .szDescription = "Not used in this procedure."
                        .Flags = FWintern.VariableFlags.vfDisabled
                    End With
                    With gvarExp(3)
                        .szName = "not used"
                        .szDescription = "Not used in this procedure."
                        .Flags = FWintern.VariableFlags.vfDisabled
                    End With
            End Select

            ' Types above 5 enable the Band variable (-1 to 4) and the Level variable, and types 0
            ' to 5 disable both. This runs after the Select for every lNew.
            If lNew > 5 Then
                With gvarExp(4)
                    .szName = "Band"
                    .Flags = FWintern.VariableFlags.vfInteger Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfIndex Or FWintern.VariableFlags.vfNumeric Or FWintern.VariableFlags.vfString
                    .szDescription = "Center frequency, hard-coded in Matlab function." & ControlChars.NewLine & "Number of ILD values must be a multiple of number of ITD and number of Band values, ignoring negative Band values!"
                    .dMin = -1
                    .dMax = 4
                    ' The default has no negative Band, so all four values count in
                    ' CheckVariables. A value of -1 passes dMin, but then Bands 1 to 4 are
                    ' expected as well when the band check is requested.
                    .szDefault = "1;2;3;4"
                End With
            Else
                ' For types 0 to 5 only name, description and flags change, so the Band default
                ' and limits stay from any earlier band-type call.
                With gvarExp(4)
                    .szName = "not used"
                    .szDescription = "Not used in this procedure."
                    .Flags = FWintern.VariableFlags.vfDisabled
                End With
            End If

            If lNew > 5 Then
                With gvarExp(5)
                    .szName = "Level"
                    ' The Level variable, unlike Band, carries vfDecibel and vfNegative; its
                    ' limits of -200 to 200 set below are the same as those of the Level constant
                    ' in the non-band acoustic types.
                    .Flags = FWintern.VariableFlags.vfMaximum Or FWintern.VariableFlags.vfMinimum Or FWintern.VariableFlags.vfDecibel Or FWintern.VariableFlags.vfNegative Or FWintern.VariableFlags.vfNumeric Or FWintern.VariableFlags.vfString
                    .szDescription = "Sets the level of the cosine signal. Level roving will be applied to the level."
                    .dMin = -200
                    .dMax = +200
                    ' Four levels 6 dB apart, starting at the -18 dB default of the Level
                    ' constant: -18, -24, -30, -36.
                    .szDefault = "-18;-24;-30;-36"
                End With
            Else
                ' As with Band, the Level default and limits stay from an earlier band-type call.
                With gvarExp(5)
                    .szName = "not used"
                    .szDescription = "Not used in this procedure."
                    .Flags = FWintern.VariableFlags.vfDisabled
                End With
            End If

	End Sub
	Public Sub OnChange(lExpType As Integer)

	End Sub

	''' <summary>
	''' Handles an output change from the dialog. Definitions are rebuilt for the pending type,
	''' which is 0 until OnExpTypeChange has been called.
	''' </summary>
	Public Sub OnOutputDeviceChange(lOld As ExpSuite.STIM.GENMODE, lNew As ExpSuite.STIM.GENMODE)

		' When the output is the same, there is nothing to rebuild and the definitions stay as
		' they are.
		If lOld = lNew Then Return

		' The new output is stored before UpdatePar so that a later type change builds its
		' definitions for this output; OnSet reads gStimOutput, not this field.
		mStimOutputTemp = lNew

		' The pending type is passed as both old and new, so the definitions are rebuilt for the
		' same type under the new output.
		UpdatePar(lNew, mlExpTypeTemp, mlExpTypeTemp)

	End Sub

	''' <summary>
	''' Handles a type change from the dialog. It uses the pending output, which is acoustic until
	''' OnOutputDeviceChange has been called.
	''' </summary>
	Public Sub OnExpTypeChange(lOld As Integer, lNew As Integer)

		' An unchanged type leaves the pending type and all definitions as they are.
		If lOld = lNew Then Return

		mlExpTypeTemp = lNew

		' Definitions are rebuilt at once for the new type; the item list columns follow only when
		' OnSet later finds glExpType changed.
		UpdatePar(mStimOutputTemp, lOld, lNew)

	End Sub

End Module
