' Keeps one row of the ST_Rights table in fields exposed as properties, and moves it to and from
' the database through clsDBConnect. The parameterless SetValues inserts the current values as a
' new row. SetValues with an id rewrites that row's description and update stamp, GetValues loads
' a row into the properties, and Delete removes a row. Each of these opens its own connection,
' runs one statement and disconnects, so nothing is held between calls. An empty description is
' stored as the text -1 and turned back into an empty string on load.
Option Explicit On

Imports System.Data.Odbc

Public Class clsDBRights
    'Structure for ST_Rights Table
    '-----------------------------------------------------------------------------------------------
    '<Class>clsDBRight</Class>
    '<Included_Files></Included_Files>
    '<Uncertainities>Confusion</Uncertainities>
    '-----------------------------------------------------------------------------------------------
    'All Ids From The Corresponding Tables....not defined
    Dim Right_Id As Int32               'RightId Primary key ,
    Dim Right_Name As String            'UNIQUE key, Varchar(100), Should not be Null.
    Dim Right_Description As String     'Can be NULL, please add some text Else keep Blank, Varchar(200)
    Protected Creation_Date As Date     ' I think you know what date is it.
    Protected Created_By As Int32       'RoleCreator User id
    Protected Updated_By As Int32       'User which updated the details of the Role,,or created the First time
    Protected Update_Date As Date       'DateTime of last updade
    Protected Table_Name As String      'Table Maping, not to be displayed to the user.
    Protected Is_New As Boolean         ' = true, for New Record; = false for existing Records.

    Public Property RightId() As Int32
        Get
            Return Right_Id
        End Get
        Set(ByVal Value As Int32)
            Right_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' The name is written only by the insert; SetValues with an id leaves the stored RightName as
    ''' it was, whatever this property holds.
    ''' </summary>
    Public Property RightName() As String
        Get
            Return Right_Name
        End Get
        Set(ByVal Value As String)
            Right_Name = Value
        End Set
    End Property

    Public Property RightDescription() As String
        Get
            Return Right_Description
        End Get
        Set(ByVal Value As String)
            Right_Description = Value
        End Set
    End Property

    Public Property CreatedBy() As Int32
        Get
            Return Created_By
        End Get
        Set(ByVal Value As Int32)
            Created_By = Value
        End Set
    End Property

    Public Property CreationDate() As Date
        Get
            Return Creation_Date
        End Get
        Set(ByVal Value As Date)
            Creation_Date = Value
        End Set
    End Property

    Public Property UpdatedBy() As Int32
        Get
            Return Updated_By
        End Get
        Set(ByVal Value As Int32)
            Updated_By = Value
        End Set
    End Property

    Public Property UpdateDate() As Date
        Get
            Return Update_Date
        End Get
        Set(ByVal Value As Date)
            Update_Date = Value
        End Set
    End Property

    Public Property TableName() As String
        Get
            Return Table_Name
        End Get
        Set(ByVal Value As String)
            Table_Name = Value
        End Set
    End Property

    Public Property IsNew() As Boolean
        Get
            Return Is_New
        End Get
        Set(ByVal Value As Boolean)
            Is_New = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds one INSERT from the current properties. RightId is not in the column list, so the
    ''' database must assign it, and the new id is not read back into RightId. Single quotes in the
    ''' name and description are doubled, so can't becomes can''t and stays inside its SQL literal.
    ''' Dates use ToString("s"), the sortable yyyy-MM-ddTHH:mm:ss form, which does not change with
    ''' the current culture.
    ''' </summary>
    Public Function SetValues()
        Dim SQL As String

        Dim objConn As New clsDBConnect
        ' An empty description goes in as the literal -1, the marker that GetValues maps back to
        ' an empty string; a description typed as exactly -1 therefore also loads as empty.
        If RightDescription <> "" Then
            SQL = "Insert into ST_Rights(RightName,RightDescription,CreationDate,CreatedBy,LastUpdateDate,Updatedby)values('" & Replace(RightName, "'", "''") & "','" & Replace(RightDescription, "'", "''") & "','" & CreationDate.ToString("s") & "'," & CreatedBy & ",'" & UpdateDate.ToString("s") & "'," & UpdatedBy & ")"
        Else
            SQL = "Insert into ST_Rights(RightName,RightDescription,CreationDate,CreatedBy,LastUpdateDate,Updatedby)values('" & Replace(RightName, "'", "''") & "','" & "-1" & "','" & CreationDate.ToString("s") & "'," & CreatedBy & ",'" & UpdateDate.ToString("s") & "'," & UpdatedBy & ")"
        End If
        objConn.Connect()
        objConn.ExecUpdate(SQL)

        objConn.DisConnect()
        objConn = Nothing
    End Function

    ''' <summary>
    ''' Updates row Ri_Id only in RightDescription, LastUpdateDate and Updatedby; the RightId
    ''' property is ignored, and an id with no row changes nothing. The same -1 marker stands in for
    ''' an empty description.
    ''' </summary>
    Public Function SetValues(ByVal Ri_Id As Integer)
        Dim SQL As String

        Dim objConn As New clsDBConnect
        If RightDescription <> "" Then
            SQL = "UPDATE ST_Rights SET RightDescription= '" & Replace(RightDescription, "'", "''") & "',LastUpdateDate= '" & UpdateDate.ToString("s") & "' ,Updatedby= " & UpdatedBy & " WHERE RightId =" & Ri_Id
        Else
            SQL = "UPDATE ST_Rights SET RightDescription= '" & "-1" & "',LastUpdateDate= '" & UpdateDate.ToString("s") & "' ,Updatedby= " & UpdatedBy & " WHERE RightId =" & Ri_Id
        End If
        objConn.Connect()
        objConn.ExecUpdate(SQL)

        objConn.DisConnect()
        objConn = Nothing
    End Function

    ''' <summary>
    ''' Loads the row with RightId = Ri_Id into the properties. When no row matches, Read returns
    ''' False and every property keeps its earlier value. The reader is closed before the connection
    ''' is released.
    ''' </summary>
    Public Sub GetValues(ByVal Ri_Id As Integer)
        Dim dtrLoop As OdbcDataReader
        Dim SQL As String = "Select * from ST_Rights where RightId=" & Ri_Id
        Dim objConn As New clsDBConnect

        objConn.Connect()
        dtrLoop = objConn.ExecQueryReader(SQL)

        If dtrLoop.Read Then

            RightId = dtrLoop("RightId")
            RightName = dtrLoop("RightName")
            If dtrLoop("RightDescription") = "-1" Then
                RightDescription = ""
            Else
                RightDescription = dtrLoop("RightDescription")
            End If
            CreationDate = dtrLoop("CreationDate")
            CreatedBy = dtrLoop("CreatedBy")
            UpdateDate = dtrLoop("LastUpdateDate")
            UpdatedBy = dtrLoop("Updatedby")

        End If
        dtrLoop.Close()

        objConn.DisConnect()
        objConn = Nothing

    End Sub

    ''' <summary>
    ''' Removes only the ST_Rights row; links in ST_RoleRights to this RightId stay, and
    ''' clsDBRolesRights.Delete with a flag other than 1 removes those by RightId.
    ''' </summary>
    Public Sub Delete(ByVal Ri_Id As Integer)
        Dim SQL As String

        SQL = "Delete from St_Rights where RightId=" & Ri_Id
        Dim objConn As New clsDBConnect

        objConn.Connect()
        objConn.ExecUpdate(SQL)
        objConn.DisConnect()
        objConn = Nothing
    End Sub
End Class
