''' <summary>
''' Holds the connection string that clsDataBase's user, group, station and sensor calls use.
''' </summary>
Public Class clsConnection
    Private m_ConnectionString As String
    Private m_ServerName As String

    Public Sub New(ByVal ConnectionString As String)
        m_ConnectionString = ConnectionString
        Try
            ' The server name is parsed out with SqlConnectionStringBuilder; text it cannot parse
            ' leaves ServerName as "" instead of failing the constructor, while ConnectionString
            ' keeps the text as given.
            m_ServerName = New SqlClient.SqlConnectionStringBuilder(ConnectionString).DataSource
        Catch ex As Exception
            m_ServerName = ""
        End Try
    End Sub

    Public Sub New(ByVal ServerName As String, ByVal DataSource As String, ByVal USERID As String, ByVal Password As String, ByVal TimeOut As Integer)
        m_ServerName = ServerName
        ' Parts are joined as given: ("Srv", "ICSDB", "u", "p", 30) gives "Data Source=Srv;Initial
        ' Catalog=ICSDB;User ID=u;Password=p;Connect Timeout=30". The parameter named DataSource
        ' fills Initial Catalog.
        m_ConnectionString = "Data Source=" & ServerName & ";Initial Catalog=" & DataSource & ";User ID=" & USERID & ";Password=" & Password & ";Connect Timeout=" & TimeOut
    End Sub

    ''' <summary>
    ''' Windows (integrated) security: no user or password.
    ''' </summary>
    Public Sub New(ByVal ServerName As String, ByVal DataSource As String, ByVal TimeOut As Integer)
        m_ServerName = ServerName
        m_ConnectionString = "Data Source=" & ServerName & ";Initial Catalog=" & DataSource & ";Integrated Security=True;Connect Timeout=" & TimeOut
    End Sub

    Public ReadOnly Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
    End Property

    Public ReadOnly Property ServerName() As String
        Get
            Return m_ServerName
        End Get
    End Property
End Class
