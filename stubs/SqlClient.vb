' Stand-in for System.Data.SqlClient, with the members PnDat03 calls. The server is a folder on
' this machine and each database in it the SQLite file <Initial Catalog>.db. An error carries
' SQLite's code as its Number. Logins and passwords are not checked.
Namespace System.Data.SqlClient

  Public Class SqlConnection
    Inherits SqliteConnection

    Public Overrides Property ConnectionString As String
      Get
        Return MyBase.ConnectionString
      End Get
      Set(ByVal value As String)
        ' SqliteConnection's constructor sets an empty string.
        If String.IsNullOrEmpty(value) Then Return
        Dim vParts As DbConnectionStringBuilder = Parts(value)
        MyBase.ConnectionString = FileConnectionString(CatalogFile(vParts("Data Source"), vParts("Initial Catalog")))
      End Set
    End Property

    Public Overrides Sub Open()
      Try
        MyBase.Open()
      Catch ex As SqliteException
        Throw New SqlException(ex)
      End Try
    End Sub
  End Class

  Public Class SqlCommand
    Inherits SqliteCommand

    Public Sub New()
    End Sub

    Public Sub New(ByVal vSQL As String, ByVal vConnection As SqlConnection)
      MyBase.New(vSQL, vConnection)
    End Sub

    Public Overrides Function ExecuteNonQuery() As Integer
      Try
        Return MyBase.ExecuteNonQuery()
      Catch ex As SqliteException
        Throw New SqlException(ex)
      End Try
    End Function
  End Class

  Public Class SqlDataAdapter
    Public Property SelectCommand As SqlCommand

    Public Sub Fill(ByVal vDS As DataSet)
      Try
        SqliteStandIn.Fill(SelectCommand, vDS, "Table")
      Catch ex As SqliteException
        Throw New SqlException(ex)
      End Try
    End Sub

    Public Sub Dispose()
    End Sub
  End Class

  Public Class SqlException
    Inherits Exception

    Public ReadOnly Property Number As Integer

    Friend Sub New(ByVal vCause As SqliteException)
      MyBase.New(vCause.Message, vCause)
      Number = vCause.SqliteErrorCode
    End Sub
  End Class

  Public Class SqlConnectionStringBuilder
    Public Property ConnectTimeout As Integer
    Public Property DataSource As String
    Public Property InitialCatalog As String
    Public Property Password As String
    Public Property PersistSecurityInfo As Boolean
    Public Property Pooling As Boolean
    Public Property UserID As String

    ''' <summary>
    ''' SqlClient's builder writes every keyword that was set, but this one gives only Data Source
    ''' and Initial Catalog, so user, password, timeout and pooling never reach the connection
    ''' string.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return New DbConnectionStringBuilder From {{"Data Source", DataSource}, {"Initial Catalog", InitialCatalog}}.ToString
    End Function
  End Class

End Namespace
