Option Explicit On

''' <summary>
''' The rights of a login's role, one flag per right. clsDBRoles.GetRights sets the flags of the
''' rights given to the role; every other flag stays False. SetSession keeps it in
''' Session("User_Rights").
''' </summary>
Public Class clsUserRight
    'Structure for the rights of one role
    '-----------------------------------------------------------------------------------------------
    '<Class>clsUserRight</Class>
    '<Included_Files>clsDBRoles</Included_Files>
    '-----------------------------------------------------------------------------------------------

    Public Property ADD_A_NEW_CUBE() As Boolean
    ''' <summary>
    ''' Each flag is an auto-property with no check or side effect, so setting one changes only this
    ''' object and nothing stored for the role.
    ''' </summary>
    Public Property ADD_NEW_USER() As Boolean
    Public Property ADD_OLAP_SERVER_TO_SYSTEM() As Boolean
    Public Property ADD_RIGHTS() As Boolean
    Public Property ADD_ROLE() As Boolean
    Public Property ALLOW_CHANGE_PROFILE() As Boolean
    Public Property ALLOW_DOWNLOAD_ANALYSIS() As Boolean
    Public Property ALLOW_EXPORT_ANALYSIS() As Boolean
    Public Property ALLOW_PRINT_REPORT() As Boolean
    Public Property ALLOW_SAVE_ANALYSIS() As Boolean
    Public Property ALLOW_SHARE_ANALYSIS() As Boolean
    Public Property ALLOW_UPLOAD_ANALYSIS() As Boolean
    Public Property ASSIGN_OLAP_SERVER_TO_USER() As Boolean
    Public Property ASSIGN_RIGHTS_TO_ROLE() As Boolean
    Public Property CREATE_A_LOCAL_CUBE() As Boolean
    Public Property DELETE_ANALYSIS() As Boolean
    Public Property DELETE_CUBE() As Boolean
    Public Property DELETE_EXISTING_USER() As Boolean
    Public Property DELETE_OLAP_SERVER() As Boolean
    Public Property DELETE_RIGHTS() As Boolean
    Public Property DELETE_ROLE() As Boolean
    Public Property MANAGE_LOG() As Boolean
    Public Property MODIFY_EXISTING_ANALYSIS() As Boolean
    Public Property MODIFY_EXISTING_OLAP_SERVER() As Boolean
    Public Property MODIFY_EXISTING_USER() As Boolean
    Public Property MODIFY_RIGHTS_OF_ROLE() As Boolean
    Public Property MODIFY_ROLE() As Boolean
    Public Property OPEN_CUBE() As Boolean
    Public Property VIEW_ALL_OLAP_SERVERS() As Boolean
    Public Property VIEW_ALL_RIGHTS() As Boolean
    Public Property VIEW_ALL_USERS() As Boolean
    Public Property VIEW_ANALYSIS() As Boolean
    Public Property VIEW_CUBE() As Boolean
    Public Property VIEW_DETAILS() As Boolean
    Public Property VIEW_LIST_OF_ROLES() As Boolean

End Class
