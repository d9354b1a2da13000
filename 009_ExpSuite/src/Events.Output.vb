Partial Module Events
    Sub OnSnapshot()
    End Sub

    Sub OnConnect()
        ' Sets the left and right connection flags together, so both sides count as connected.
        gblnConnectLeft = True
        gblnConnectRight = True
    End Sub

    Sub OnDisconnect()

    End Sub

    Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs() As Object)
    End Sub
End Module
