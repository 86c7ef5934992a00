' Lets a signed-in user list and register OLAP servers. A request without a session user name is
' redirected. The first load shows a version notice, checks the license, swaps the session user
' name for the Windows login name and binds that user's servers to the grid. The register button
' saves the form as a new server under that name and rebinds the grid.
Option Explicit On 

Imports System.Security.Principal
Imports System.Data.SqlClient

Public Class RegisterServer
    Inherits System.Web.UI.Page

    Protected sVersion As String


    Protected Sub myForm1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oLib As clsCommonLib
        Dim oDBServer As clsDBServer
        Dim oData As DataTable

        If Session("User_Name") Is Nothing Then
            Response.Redirect("Default.aspx", True)
        End If

        If Not IsPostBack Then
            'Not to remove the code below on file load of this aspx file
            oLib = New clsCommonLib
            oLib.ShowVersionNotification(Response)
            ' A failed license check disables registration and skips the server listing, so the
            ' grid stays unbound.
            If Not oLib.ValidateLicense(Server, Response, Session("User_Name"), Session) Then
                btnRegister.Enabled = False
                Return
            End If

            'When user connect to server, IIS gives slightly different format of username
            If User.Identity.Name.IndexOf("\") > 0 Then
                ' Keeps the text after the first backslash, so "CORP\jsmith" becomes "jsmith". A
                ' name that starts with a backslash is kept whole because IndexOf must exceed
                ' zero.
                Session("User_Name") = User.Identity.Name.Substring(User.Identity.Name.IndexOf("\") + 1)
            Else
                Session("User_Name") = User.Identity.Name
            End If

            oDBServer = New clsDBServer

            oData = oDBServer.GetValue(Session("User_Name"))
            If (oData.Rows.Count > 0) Then
                dgServers.DataSource = oData
                dgServers.DataBind()
            Else
                dgServers.Visible = False
                lblMessage.Text = "No OLAP Server available to connect, please register your OLAP server"
            End If
            oDBServer = Nothing
        End If

    End Sub


    Protected Sub btnRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegister.Click
        Dim oDBServer As clsDBServer

        Try
            oDBServer = New clsDBServer

            oDBServer.DisplayName = txtDisplayName.Text
            oDBServer.ServerName = txtOLAPServer.Text
            oDBServer.EveryoneAllowed = chkAccess.Checked
            oDBServer.CreatedBy = Session("User_Name")
            ' Saves the server, so every property must be set before this call. The grid is then
            ' rebound to show the new entry and made visible, since the first load may have hidden
            ' it.
            oDBServer.SetValues()

            dgServers.DataSource = oDBServer.GetValue(Session("User_Name"))
            dgServers.DataBind()
            dgServers.Visible = True
            oDBServer = Nothing
            lblMessage.Text = "Server registered successfully"
            txtDisplayName.Text = ""
            txtOLAPServer.Text = ""
            chkAccess.Checked = False
        Catch ex As Exception
            lblMessage.Text = "Error registering server: " & Server.HtmlEncode(ex.Message)
        End Try
    End Sub

    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        sVersion = clsCommonLib.sgLocalVersion
    End Sub

End Class
