' Shows and changes the application's activation state, which is read from a licence file under
' the site's lic folder. On first load, it opens the file through the licence library and maps its
' OEM value to a status message. The entry panel is shown only when activation is still needed.
' Submitting the panel checks the email and key against a licensing web service and writes the
' licence. It then reloads this page, so the load handler reports the new state.
Imports Anthem
Imports net.technologyinabox.web
Public Class AppActivation
    Inherits System.Web.UI.Page
    Protected sVersion As String


    Protected Sub myForm1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        'Put user code to initialize the page here
        Dim licpro As New LicenceProtector.LicProtector251Class
        Dim LicPath As String
        Dim nRtn As LicenceProtector.LPStatus251

        ' Default.aspx fills User_Name from the login identity, so requests that skip it are sent
        ' there first. The True argument ends this response.
        If IsNothing(Session("User_Name")) = True Then
            Response.Redirect("Default.aspx", True)
        End If

        ' On postback, the button handler sets the labels, so the licence is read only on the
        ' first load.
        If IsPostBack = True Then Exit Sub

        LicPath = Server.MapPath("lic\MDCLicense.lic")
        nRtn = licpro.Prepare(LicPath, "YOUR_LICENCE_PASSWORD")
        If nRtn = LicenceProtector.LPStatus251.ProtectLic_Success Then

            ' An empty OEM value means the application is not activated, 3 means the key is
            ' locked, and any other value counts as activated.
            If licpro.GetVal("", "OEM") = Nothing Then
                lblStatus.Text = "Application is not activated"
                lblMessage.Text = ""
                pnlMain.Visible = True
            ElseIf licpro.GetVal("", "OEM") = "3" Then
                lblStatus.Text = "Your activation key is locked, please contact support@helpdesk.example for assistance"
                lblMessage.Text = ""
                pnlMain.Visible = True
            Else
                lblStatus.Text = ""
                lblMessage.Text = "Appication is successfully activated. <A Href='default.aspx'>Click Here</A> to use Merlin DataCompass"
                pnlMain.Visible = False
            End If
        Else
            lblStatus.Text = ""
            lblMessage.Text = "Application licensing info not correct, please reinstall the application"
            pnlMain.Visible = False


        End If
        ' Runs after both branches, so the licence object is released whether or not Prepare
        ' succeeded.
        licpro.Quit()



    End Sub

    Protected Sub btnActivate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnActivate.Click

        Dim LicPath As String = Server.MapPath("lic\MDCLicense.lic")

        Dim LicSer As New LicenseSvr.wsLicensing
        Dim ActivationCode As String
        ActivationCode = LicSer.ValidateKey(Me.CustomerEmail.Text, Me.txtActivationCode.Text)
        ' The service returns INV for a bad email and key pair. Any other reply is passed on as
        ' the activation code.
        If ActivationCode = "INV" Then
            lblMessage.Text = "Invalid activation key and email combination, please make sure you type correct email address and activation key as suggested in registration email"
            Exit Sub
        End If

        Dim objActivation As New CyvaNex.clsActivation
        Dim strErr As String = ""


        If objActivation.ActivateLicense(ActivationCode, Me.CustomerEmail.Text, Me.txtActivationCode.Text, LicPath, "Merlin Data Compass", "D1001", "YOUR_LICENCE_PASSWORD", "OEM", New clsCommonLib().GetLPWebUrl(Session), strErr, True) = False Then
            lblMessage.Text = strErr
        Else
            ' A plain redirect makes the next load a non-postback, so myForm1_Load re-reads the
            ' file just written.
            Response.Redirect("AppActivation.aspx")
        End If

    End Sub

    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        sVersion = clsCommonLib.sgLocalVersion
    End Sub
End Class
