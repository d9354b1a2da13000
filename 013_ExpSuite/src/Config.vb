' Shared settings for the experiment suite: public trap and rove fields used elsewhere in the
' program, plus fixed constants for the item list file extension, the player channel count and the
' experiment type.
Option Strict On

Module Config
    ''' <summary>
    ''' These public fields have no initializer, so they hold zero until other code assigns them.
    ''' </summary>
    Public glTrapLength As Integer
    Public glRampOnDuration As Integer
    Public glRampOffDuration As Integer
    Public glTrapNumber As Integer
    Public gsTrapInterval As Double 'ronfac/singlelevdur
    Public gsRoveRatio As Double

    Public Const ItemListExtension As String = "itl"

    '######################################################################################
    '#  PLAYER Constants
    '######################################################################################
    Public Const PLAYER_MAXCHANNELS As Short = 2 ' Output mono. frmTurntable was designed to cycle through this

    '######################################################################################
    '#  Experiment Constants
    '######################################################################################
    Public Const ExpTypeNumber As Short = 1

End Module
