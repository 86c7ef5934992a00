Module ModGeneral

    'Variable to hold the current User Name.
    Public gUserName As String = ""

    'Quotes a value of a connection string, so that it stays one value whatever it holds.
    Public Function QuoteConnValue(ByVal sValue As String) As String
        If sValue Is Nothing Then sValue = ""
        Return """" & sValue.Replace("""", """""") & """"
    End Function
    
End Module
