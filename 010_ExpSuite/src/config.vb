Option Explicit On 
Module Config
    ' This module holds all global constants and variables which are
    ' experiment-dependent and may have to be modified.
    Public Const PLAYER_MAXCHANNELS As Short = 2
    Public Const ExpTypeNumber As Short = 1 ' 1 .. Polyrhythm experiment
    ' File extension for item list files
    Public Const ItemListExtension As String = "itl"
    ' Experiment Parameter
    Public gStimDur As Double
    ''' <summary>
    ''' gFrequency and gStimDur both go into stimulus file names, so changing either one means
    ''' earlier generated files are no longer found and are generated again.
    ''' </summary>
    Public gFrequency As Integer
    Public gAmp As Integer
    ' Stair "settings" transferred to dialog for configuration
    Public gNStaircases As Integer
    Public gNUp As Integer
    Public gIniStepSize As Double
    Public gStepSizeFactor As Double
    Public gFinalStepSize As Double
    Public gNTurnarounds As Integer
    Public gNCalc As Integer

    ''' <summary>
    ''' These arrays have no bounds here and stay Nothing until dimensioned with ReDim.
    ''' </summary>
    Public gBPM() As Object
    Public gStimRatio() As Object
    Public gJitterStart() As Object

    Public Const FLGSORTCOLS As Short = 3
End Module
