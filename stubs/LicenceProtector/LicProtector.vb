' Stand-in for the LicenceProtector licence library, which can't be had here.
' It always refuses: no key and no licence file are shipped, and nothing (a setting, a date
' or a file) turns it on. Only the members that CyvaNex.clsActivation and AppActivation call.
Namespace LicenceProtector

    Public Enum LPStatus251
        LP_OK = 0
        ProtectLic_Success = 0
        LP_IGNORE_ERROR = 1
        LP_EXPIRES_IN_DAYS = 2
        LP_EXPIRES_IN_COUNTER = 3
        LP_RETRY_AND_EXPIRES_IN_HOURS = 4
        LP_LICFILE_NOT_FOUND = 10
        LP_LICFILE_INVALID = 11
        LP_NOT_PREPARED = 12
        LP_REFUSED = 13
    End Enum

    Public Interface LicProtector251
        Property WebServiceURL() As String
        Property NextVerification() As Date
        Function Prepare(ByVal sPath As String, ByVal sSecKey As String) As LPStatus251
        Sub Quit()
        Function GetVal(ByVal sModule As String, ByVal sEntry As String) As String
        Sub SetVal(ByVal sModule As String, ByVal sEntry As String, ByVal oValue As Object)
        Function GetTagValue(ByVal sModule As String) As String
        Function GetCustomer() As String
        Function WebRegister(ByVal sProject As String, ByVal sModule As String, ByVal sKey As String, ByVal sEmail As String) As LPStatus251
        Function ApplyActivationKey(ByVal sKey As String) As LPStatus251
        Function CheckLicence(ByVal sProject As String, ByVal sKey As String, ByVal sUser As String, ByVal bOnline As Boolean) As LPStatus251
        Function Validate(ByVal sModule As String, ByVal sUser As String, ByVal bCount As Boolean) As LPStatus251
        Function RemainingLicences(ByVal sModule As String) As Integer
        Function TotalLicences(ByVal sModule As String) As Integer
        Function GetErrorMessage(ByVal nStatus As LPStatus251) As String
    End Interface

    Public Class LicProtector251Class
        Implements LicProtector251

        Private mStatus As LPStatus251 = LPStatus251.LP_NOT_PREPARED
        Private mUrl As String = ""
        Private mNext As Date

        Public Property WebServiceURL() As String Implements LicProtector251.WebServiceURL
            Get
                Return mUrl
            End Get
            Set(ByVal value As String)
                mUrl = value
            End Set
        End Property

        Public Property NextVerification() As Date Implements LicProtector251.NextVerification
            Get
                Return mNext
            End Get
            Set(ByVal value As Date)
                mNext = value
            End Set
        End Property

        ' No licence file is shipped and none can be verified here: every file is refused.
        Public Function Prepare(ByVal sPath As String, ByVal sSecKey As String) As LPStatus251 Implements LicProtector251.Prepare
            If System.IO.File.Exists(sPath) Then
                mStatus = LPStatus251.LP_LICFILE_INVALID
            Else
                mStatus = LPStatus251.LP_LICFILE_NOT_FOUND
            End If
            Return mStatus
        End Function

        Public Sub Quit() Implements LicProtector251.Quit
            mStatus = LPStatus251.LP_NOT_PREPARED
        End Sub

        Public Function GetVal(ByVal sModule As String, ByVal sEntry As String) As String Implements LicProtector251.GetVal
            Return Nothing
        End Function

        Public Sub SetVal(ByVal sModule As String, ByVal sEntry As String, ByVal oValue As Object) Implements LicProtector251.SetVal
        End Sub

        Public Function GetTagValue(ByVal sModule As String) As String Implements LicProtector251.GetTagValue
            Return ""
        End Function

        Public Function GetCustomer() As String Implements LicProtector251.GetCustomer
            Return ""
        End Function

        Public Function WebRegister(ByVal sProject As String, ByVal sModule As String, ByVal sKey As String, ByVal sEmail As String) As LPStatus251 Implements LicProtector251.WebRegister
            Return LPStatus251.LP_REFUSED
        End Function

        Public Function ApplyActivationKey(ByVal sKey As String) As LPStatus251 Implements LicProtector251.ApplyActivationKey
            Return LPStatus251.LP_REFUSED
        End Function

        Public Function CheckLicence(ByVal sProject As String, ByVal sKey As String, ByVal sUser As String, ByVal bOnline As Boolean) As LPStatus251 Implements LicProtector251.CheckLicence
            Return LPStatus251.LP_REFUSED
        End Function

        Public Function Validate(ByVal sModule As String, ByVal sUser As String, ByVal bCount As Boolean) As LPStatus251 Implements LicProtector251.Validate
            Return LPStatus251.LP_REFUSED
        End Function

        Public Function RemainingLicences(ByVal sModule As String) As Integer Implements LicProtector251.RemainingLicences
            Return 0
        End Function

        Public Function TotalLicences(ByVal sModule As String) As Integer Implements LicProtector251.TotalLicences
            Return 0
        End Function

        Public Function GetErrorMessage(ByVal nStatus As LPStatus251) As String Implements LicProtector251.GetErrorMessage
            Select Case nStatus
                Case LPStatus251.LP_OK
                    Return "The licence is valid."
                Case LPStatus251.LP_LICFILE_NOT_FOUND
                    Return "The licence file was not found."
                Case LPStatus251.LP_LICFILE_INVALID
                    Return "The licence file is not valid."
                Case LPStatus251.LP_NOT_PREPARED
                    Return "The licence file has not been opened."
                Case Else
                    Return "The licence was refused."
            End Select
        End Function
    End Class

End Namespace
