<%@ WebService Language="VB" Class="wsLicensing" %>
' Stand-in for the vendor's licence web service (LicenseSvr.wsLicensing), served by this
' machine's host under /licensing/. It knows no key: ValidateKey always refuses with "INV".
Imports System.Web.Services

<WebService([Namespace]:="http://tempuri.org/DataCompassLicensingService/Service1")> _
Public Class wsLicensing
    Inherits WebService

    <WebMethod()> _
    Public Function ValidateKey(ByVal sEmail As String, ByVal sKey As String) As String
        Return "INV"
    End Function
End Class
