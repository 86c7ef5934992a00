' Wraps a licensing library object to activate a product through a web service, to check the
' stored licence later, to check a user against a module's licence count, and to read the licensed
' customer name. Each public method first calls Prepare with the path and security key, then works
' on the prepared licence data. Failures come back through the ByRef sError string, as the
' library's message plus the numeric status. ActivateLicense stores two values that CheckLicense
' reads later: a flag under the sToken name set to 2 and, when a key is applied, that key under
' the module's TAG value.
Imports LicenceProtector
Imports System.Web

Public Class clsActivation

    Private lp As LicProtector251 = New LicProtector251Class
    ''' <summary>
    ''' Holds only the status of the most recent library call; each method overwrites it before
    ''' testing it.
    ''' </summary>
    Private lpStatus As LPStatus251

    '=========================================================
    '= Site Activation
    '=========================================================
    Public Function ActivateLicense(ByVal sUserFullName As String, ByVal sEmail As String, _
                           ByVal txtActivationKey As String, ByVal sPath As String, _
                           ByVal sProject As String, ByVal sModule As String, _
                           ByVal pSecKey As String, ByVal sToken As String, _
                           ByVal sWebServiceURL As String, ByRef sError As String, _
                           Optional ByVal isTrial As Boolean = False) As Boolean

        Dim pCust As String = sUserFullName
        ' The customer name is written under the fixed name CST before registration, so the
        ' activation is tied to pCust.
        Const pBindedTo As String = "CST"


        ' Prepare the application
        lpStatus = lp.Prepare(sPath, pSecKey)

        ' Set the Customer and also bind it
        lp.SetVal("", pBindedTo, pCust)

        ' Send license request
        lp.WebServiceURL = sWebServiceURL
        ' Sends project, module, key and email to the service at sWebServiceURL. Any status other
        ' than LP_OK ends the activation, with Quit called before the error text is built.
        lpStatus = lp.WebRegister(sProject, sModule, txtActivationKey, sEmail)
        If lpStatus <> LPStatus251.LP_OK Then
            lp.Quit()
            sError = lp.GetErrorMessage(lpStatus) & _
                vbCrLf & "Error Code:" & lpStatus
            Return False
        End If

        ' This marks the installation as activated: CheckLicense refuses to go on unless the value
        ' under sToken reads back as "2".
        lp.SetVal("", sToken, 2)

        'Validate key
        If txtActivationKey <> lp.GetTagValue(sModule) Then
            ' A key is applied only when it differs from the one already tagged on the module. It
            ' is then saved as the module's TAG value, which CheckLicense passes to CheckLicence.
            lpStatus = lp.ApplyActivationKey(txtActivationKey)
            If lpStatus <> LPStatus251.LP_OK Then
                lp.Quit()
                sError = lp.GetErrorMessage(lpStatus) & _
                    vbCrLf & "Error Code:" & lpStatus
                Return False
            End If
            lp.SetVal(sModule, "TAG", txtActivationKey)
        End If

        ' For a trial, the next verification time is set to the current moment.
        If isTrial Then
            lp.NextVerification = Now
        End If
        lp.Quit()
        sError = ""
        Return True
    End Function

    Public Function CheckLicense(ByVal sPath As String, ByVal sProject As String, _
                                 ByVal sModule As String, ByVal pSecKey As String, _
                                 ByVal sToken As String, ByVal sWebServiceURL As String, _
                                 ByRef sError As String) As Boolean

        Dim pCust As String = ""

        ' Prepare the application
        lpStatus = lp.Prepare(sPath, pSecKey)

        If lpStatus <> LPStatus251.LP_OK Then
            lp.Quit()
            sError = lp.GetErrorMessage(lpStatus) & _
                                vbCrLf & "Error Code:" & lpStatus & _
                                vbCrLf & vbCrLf & _
                                "Please reinstall the application"

            Return False
        End If

        ' This matches the flag written by ActivateLicense. Without it no online check is made and
        ' the user is told to ask for activation.
        If lp.GetVal("", sToken) <> "2" Then
            lp.Quit()
            sError = "This application requires activation, please contact license@rentafen.com for assistance"
            Return False
        Else

            lp.WebServiceURL = sWebServiceURL
            ' The online check uses the key that ActivateLicense stored under the module's TAG
            ' value.
            lpStatus = lp.CheckLicence(sProject, lp.GetVal(sModule, "TAG"), "", True)
            pCust = lp.GetCustomer()

            lp.Quit()

            ' Besides LP_OK, the statuses named for an expiry in days, counter or hours, and for
            ' an ignored error, also count as a valid licence.
            If lpStatus = LPStatus251.LP_OK Or _
               lpStatus = LPStatus251.LP_EXPIRES_IN_DAYS Or _
               lpStatus = LPStatus251.LP_EXPIRES_IN_COUNTER Or _
               lpStatus = LPStatus251.LP_RETRY_AND_EXPIRES_IN_HOURS Or _
               lpStatus = LPStatus251.LP_IGNORE_ERROR Then

                sError = ""
                Return True

            Else

                sError = lp.GetErrorMessage(lpStatus) & _
                    vbCrLf & "Error Code:" & lpStatus
                Return False

            End If
        End If
    End Function


    Public Function ValidateUser(ByVal sPath As String, ByVal pSecKey As String, _
                                 ByVal sModule As String, ByVal sUser As String, _
                                 ByRef sError As String) As Boolean
        ' Prepare the application
        lpStatus = lp.Prepare(sPath, pSecKey)

        If lpStatus <> LPStatus251.LP_OK Then
            lp.Quit()
            sError = lp.GetErrorMessage(lpStatus) & _
                                vbCrLf & "Error Code:" & lpStatus & _
                                vbCrLf & vbCrLf & _
                                "Please reinstall the application"

            Return False
        End If

        lpStatus = lp.Validate(sModule, sUser, False)

        ' A status whose numeric value is 1 is accepted alongside LP_OK; any other status fails
        ' with the library's message.
        If lpStatus <> LPStatus251.LP_OK And lpStatus <> CType(1, LPStatus251) Then

            sError = lp.GetErrorMessage(lpStatus) & _
                vbCrLf & "Error Code:" & lpStatus
            lp.Quit()

            Return False
        Else

            ' With no licences left the method still returns True, but sError gets a message
            ' naming the total, so callers must look at sError as well as the result. On the other
            ' success path sError keeps whatever the caller passed in.
            If lp.RemainingLicences(sModule) = 0 Then
                sError = "Your license allow only " & lp.TotalLicences(sModule) & _
              " users and all of them are in use. To buy more licenses, please contact <A HREF='mailto: sales@rentafen.com'>sales@rentafen.com</A>"
                lp.Quit()
                Return True
            Else
                lp.Quit()
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the customer name from the prepared licence data, or an empty string when Prepare
    ''' fails.
    ''' </summary>
    Public Function getUserName(ByVal sPath As String, ByVal pSecKey As String) As String
        ' Prepare the application
        lpStatus = lp.Prepare(sPath, pSecKey)

        If lpStatus <> LPStatus251.LP_OK Then
            lp.Quit()
            Return ""
        Else
            Return lp.GetCustomer
        End If
    End Function
End Class
