Module ModGeneral

    'Variable to hold the current User Name.
    Public gUserName As String = ""
    
End Module
