''' <summary>
''' The experiment window that the subject sees: a request text, the intervals of a trial, the
''' response buttons, a Next button and the progress. A response comes from a button or a key and
''' is fetched with GetResponse: the index of the alternative, or RESP_NEXT, RESP_PREV, RESP_ABORT.
''' </summary>
Friend Class frmExp

    <Flags()> Public Enum EXPFLAGS
        expfNone = 0
        expflProgressSyncToBreak = 1
    End Enum

    Public Const RESP_NEXT As Integer = 256
    Public Const RESP_PREV As Integer = 257
    Public Const RESP_ABORT As Integer = 258

    Public Delegate Sub OnResponseCallback(ByVal lResponse As Integer)

    ''' <summary>Screens: what a key or the Next button means depends on the screen shown.</summary>
    Private Enum SCREEN
        scrBlank
        scrStart
        scrStim
        scrNext
        scrEnd
    End Enum

    Private mScreen As SCREEN
    Private mlAFC As Integer
    Private mlResponseKeys() As Integer = {}
    Private mlNextKey As Integer
    Private mlPrevKey As Integer
    Private mblnEnabled As Boolean
    Private mlResponse As Integer = -1
    Private mdtResponse As Date
    Private mcbOnResponse As OnResponseCallback
    Private mszNames() As String = {}

    ''' <summary>True while an experiment or a test runs in the window.</summary>
    Public Property InExperiment As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>Prepares the window for lAFC response alternatives and lIFC intervals a trial.
    ''' lMode: the response mode (reserved). Returns "" or an error text.</summary>
    Public Function Init(ByVal lMode As Integer, ByVal lAFC As Integer, ByVal lIFC As Integer, ByVal lFlags As EXPFLAGS) As String
        Dim lInt As Integer
        If lAFC < 1 OrElse lIFC < 1 Then Return "Experiment window: at least one alternative and one interval needed."
        mlAFC = lAFC
        mszNames = New String(lAFC - 1) {}
        pnlIntervals.Controls.Clear()
        For lInt = 1 To lIFC
            pnlIntervals.Controls.Add(New Label With {.Text = TStr(lInt), .Width = 60, .Height = 40, .TextAlign = ContentAlignment.MiddleCenter, .BorderStyle = BorderStyle.FixedSingle})
        Next
        mlResponse = -1
        mblnEnabled = False
        Return ""
    End Function

    Public Sub SetResponseNames(ByVal szNames() As String, ByVal szToolTips() As String, ByVal imgButtons() As Image, ByVal varReserved As Object)
        Dim lIndex As Integer
        For lIndex = 0 To mlAFC - 1
            mszNames(lIndex) = If(szNames IsNot Nothing AndAlso lIndex <= UBound(szNames), szNames(lIndex), "")
        Next
    End Sub

    ''' <summary>Response buttons: lButtons(i) is the place of alternative i's button; alternatives
    ''' at the same place share one button, which answers with the last of them.</summary>
    Public Sub SetResponseButtons(ByVal lButtons() As Integer, ByVal lFlags As Integer, ByVal lCaptionSize As STIM.LOUDNESS)
        Dim dictPlaces As New SortedDictionary(Of Integer, Integer), lIndex As Integer
        For lIndex = 0 To UBound(lButtons)
            dictPlaces(lButtons(lIndex)) = lIndex
        Next
        pnlButtons.Controls.Clear()
        For Each lAlt As Integer In dictPlaces.Values
            Dim btn As New Button With {.Tag = lAlt, .Width = 200, .Height = 80, .Font = New Font("Sans", 12 + 4 * lCaptionSize),
                .Text = If(lAlt < mszNames.Length AndAlso mszNames(lAlt) <> "", mszNames(lAlt), "Response")}
            AddHandler btn.Click, Sub(s As Object, ev As EventArgs) Respond(CInt(CType(s, Button).Tag))
            pnlButtons.Controls.Add(btn)
        Next
    End Sub

    ''' <summary>Keys: lKeys(i) answers with alternative i (the last one when keys repeat); the
    ''' Next and Previous keys act on the start and next screens.</summary>
    Public Sub SetResponseKeys(ByVal lKeys() As Integer, ByVal lNextKey As Integer, ByVal lPrevKey As Integer)
        mlResponseKeys = lKeys
        mlNextKey = lNextKey
        mlPrevKey = lPrevKey
    End Sub

    Public Sub SetRequestText(ByVal szText As String, ByVal clr As Color)
        lblRequest.Text = szText
        lblRequest.ForeColor = clr
        lblRequest.Refresh()
    End Sub

    Public Sub SetProgress(ByVal sngValue As Single, ByVal szText As String)
        prgProgress.Value = CInt(Math.Max(0, Math.Min(100, sngValue)))
        lblProgress.Text = szText
    End Sub

    Public Sub SetSize(ByVal lLeft As Integer, ByVal lWidth As Integer, ByVal lTop As Integer, ByVal lHeight As Integer)
        Me.Bounds = New Rectangle(lLeft, lTop, lWidth, lHeight)
    End Sub

    Private Sub ShowScreen(ByVal scr As SCREEN, ByVal szNext As String)
        mScreen = scr
        pnlButtons.Visible = (scr = SCREEN.scrStim)
        pnlIntervals.Visible = (scr = SCREEN.scrStim)
        btnNext.Visible = (szNext <> "")
        btnNext.Text = szNext
        Me.Refresh()
    End Sub

    Public Sub ShowBlankScreen(ByVal blnOnTop As Boolean)
        Me.TopMost = blnOnTop
        ShowScreen(SCREEN.scrBlank, "")
    End Sub

    Public Sub ShowStartScreen()
        ShowScreen(SCREEN.scrStart, "Start")
    End Sub

    ''' <summary>The trial's screen with interval lInterval marked (none when out of range).</summary>
    Public Sub ShowStimScreen(ByVal lInterval As Integer, ByVal lFlags As Integer)
        Dim lIndex As Integer
        For lIndex = 0 To pnlIntervals.Controls.Count - 1
            pnlIntervals.Controls(lIndex).BackColor = If(lIndex = lInterval, Color.Yellow, SystemColors.Control)
        Next
        ShowScreen(SCREEN.scrStim, "")
    End Sub

    Public Sub ShowNextScreen(ByVal szText As String, ByVal clr As Color)
        SetRequestText(szText, clr)
        ShowScreen(SCREEN.scrNext, "Next")
    End Sub

    Public Sub ShowEndScreen()
        SetRequestText("End", Color.Black)
        ShowScreen(SCREEN.scrEnd, "")
    End Sub

    Public Sub EnableResponse(ByVal blnEnable As Boolean)
        mblnEnabled = blnEnable
    End Sub

    Public Sub DisableResponse()
        mblnEnabled = False
    End Sub

    ''' <summary>True when the subject goes on with the Next key: the trial then ends on the next
    ''' screen (with feedback).</summary>
    Public Function WaitForNext() As Boolean
        Return mlNextKey <> Keys.None
    End Function

    ''' <summary>The callback is called with each response as it comes.</summary>
    Public Sub SetOnResponseCallback(ByVal cb As OnResponseCallback)
        mcbOnResponse = cb
    End Sub

    ''' <summary>Takes the pending response, if there is one, into lResponse and its time into dtTime.</summary>
    Public Sub GetResponse(ByRef lResponse As Integer, ByRef dtTime As Date)
        Application.DoEvents()
        If mlResponse = -1 Then Exit Sub
        lResponse = mlResponse
        dtTime = mdtResponse
        mlResponse = -1
    End Sub

    Private Sub Respond(ByVal lResponse As Integer)
        If Not mblnEnabled AndAlso lResponse <> RESP_ABORT Then Exit Sub
        mblnEnabled = False
        mlResponse = lResponse
        mdtResponse = Now
        If mcbOnResponse IsNot Nothing Then mcbOnResponse(lResponse)
    End Sub

    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        Respond(RESP_NEXT)
    End Sub

    Private Sub frmExp_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        Dim lIndex As Integer, lResponse As Integer = -1
        If e.KeyCode = Keys.Escape Then
            gblnCancel = True
            lResponse = RESP_ABORT
        ElseIf mScreen = SCREEN.scrStart Or mScreen = SCREEN.scrNext Then
            If e.KeyCode = mlNextKey Then
                lResponse = RESP_NEXT
            ElseIf e.KeyCode = mlPrevKey Then
                lResponse = RESP_PREV
            End If
        ElseIf mScreen = SCREEN.scrStim Then
            For lIndex = 0 To UBound(mlResponseKeys)
                If e.KeyCode = mlResponseKeys(lIndex) Then lResponse = lIndex
            Next
        End If
        If lResponse = -1 Then Exit Sub
        e.Handled = True
        Respond(lResponse)
    End Sub

    Private Sub frmExp_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason <> CloseReason.UserClosing Then Exit Sub
        e.Cancel = True
        gblnCancel = True
        Respond(RESP_ABORT)
    End Sub

End Class
