' Ends the user's session on load, so pages that check Session User_Name, such as AppActivation,
' send the user back to Default. sVersion supplies the version for display.
Imports Anthem
Imports net.technologyinabox.web
Imports System.Web

Public Class frmLogoff
    Inherits System.Web.UI.Page
    Protected sVersion As String


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        Session.Clear()
        Session.Abandon()
        Session.RemoveAll()
    End Sub

    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        sVersion = clsCommonLib.sgLocalVersion
    End Sub
End Class
