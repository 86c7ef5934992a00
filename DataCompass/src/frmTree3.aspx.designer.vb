Partial Public Class frmTree3

    '''<summary>
    '''lstSlice control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstSlice As System.Web.UI.WebControls.ListBox

    '''<summary>
    '''lstDimentions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstDimentions As System.Web.UI.WebControls.ListBox

    '''<summary>
    '''lstColumns control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstColumns As System.Web.UI.WebControls.ListBox

    '''<summary>
    '''lstRows control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstRows As System.Web.UI.WebControls.ListBox

    '''<summary>
    '''lblScript control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblScript As System.Web.UI.WebControls.Label
End Class
