''' <summary>Small procedures that every module uses.</summary>
Module Proc

    ''' <summary>A number as text, with "." as the decimal separator whatever the culture.</summary>
    Public Function TStr(ByVal dValue As Double) As String
        Return dValue.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The upper bound of an array; -1 for an array that is Nothing or empty.</summary>
    Public Function GetUbound(ByVal arr As Array) As Integer
        If arr Is Nothing Then Return -1
        Return arr.GetUpperBound(0)
    End Function

    ''' <summary>Arguments of a message as text: " arg1 arg2 ...", numbers with "." as separator.</summary>
    Public Function ArgText(ByVal varArgs() As Object) As String
        Dim szText As String = ""
        For Each varArg As Object In varArgs
            szText &= " " & If(TypeOf varArg Is String, CStr(varArg), TStr(CDbl(varArg)))
        Next
        Return szText
    End Function

End Module
