' Passes the locally recorded application version to the help page markup through sVersion before
' rendering.
Imports Anthem
Imports net.technologyinabox.web
Imports System.Web

Public Class frmHelp
    Inherits System.Web.UI.Page
    Protected sVersion As String


    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        sVersion = clsCommonLib.sgLocalVersion
    End Sub
End Class
