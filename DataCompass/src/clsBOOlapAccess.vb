Imports LicenceProtector24
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.Odbc

''' <summary>
''' Holds OLAP connection settings as plain properties that only store and return values and do no
''' connection work themselves.
''' </summary>
Public Class clsBOOlapAccess

#Region " Public Declaration "

    Private DB_Access As clsDBLogins
    Private Active_Connection As OdbcConnection
    ''' <summary>
    ''' A flag that the caller sets and reads. It is not derived from the state of
    ''' Active_Connection.
    ''' </summary>
    Private Connection_State As Boolean
    Private Connection_String As String

#End Region


    Private Sub Connect()

    End Sub


#Region " Public properties "

    Public Property DBAccess() As clsDBLogins
        Get
            Return Me.DB_Access
        End Get
        Set(ByVal value As clsDBLogins)
            Me.DB_Access = value
        End Set
    End Property


    Public Property ActiveConnection() As OdbcConnection
        Get
            Return Me.Active_Connection
        End Get
        Set(ByVal Value As OdbcConnection)
            Me.Active_Connection = Value
        End Set
    End Property
    Public Property ConnectionState() As Boolean
        Get
            Return Me.Connection_State
        End Get
        Set(ByVal Value As Boolean)
            Me.Connection_State = Value
        End Set
    End Property
    Public Property ConnectionString() As String
        Get
            Return Me.Connection_String
        End Get
        Set(ByVal Value As String)
            Me.Connection_String = Value
        End Set
    End Property

#End Region
End Class
