Option Strict On
Option Explicit On


Partial Public Class frmMain

    '''<summary>
    '''lblUpdateDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblUpdateDate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pnlPrintChart control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlPrintChart As Global.Anthem.Panel

    '''<summary>
    '''dvGrid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dvGrid As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''pnlChart control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlChart As Global.Anthem.Panel

    '''<summary>
    '''drpFAColumns control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents drpFAColumns As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''drpFBColumns control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents drpFBColumns As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''pnlSAll control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlSAll As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''drpSAColumns control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents drpSAColumns As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''txtoColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtoColor As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtpColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtpColor As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtqColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtqColor As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hDims control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hDims As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''form11 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form11 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''lblScript control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblScript As Global.System.Web.UI.WebControls.Label
End Class
