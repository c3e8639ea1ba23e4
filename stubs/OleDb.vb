' Stand-in for System.Data.OleDb, with the members PnDat03 calls. Provider Microsoft.Jet.OLEDB.4.0
' opens the Data Source file as an SQLite database; SQLOLEDB opens the SQL Server stand-in's
' <Data Source>/<Initial Catalog>.db. An error carries SQLite's code as its NativeError.
Namespace System.Data.OleDb

  Public Class OleDbConnection
    Inherits SqliteConnection

    Public Sub New()
    End Sub

    Public Sub New(ByVal vConnectionString As String)
      ConnectionString = vConnectionString
    End Sub

    Public Overrides Property ConnectionString As String
      Get
        Return MyBase.ConnectionString
      End Get
      Set(ByVal value As String)
        ' SqliteConnection's constructor sets an empty string.
        If String.IsNullOrEmpty(value) Then Return
        Dim vParts As DbConnectionStringBuilder = Parts(value)
        Dim vFile As String = vParts("Data Source")
        If vParts("Provider").ToString.StartsWith("SQLOLEDB") Then vFile = CatalogFile(vFile, vParts("Initial Catalog"))
        MyBase.ConnectionString = FileConnectionString(vFile)
      End Set
    End Property

    Public Overrides Sub Open()
      Try
        MyBase.Open()
      Catch ex As SqliteException
        Throw New OleDbException(ex)
      End Try
    End Sub
  End Class

  Public Class OleDbCommand
    Inherits SqliteCommand

    Public Sub New()
    End Sub

    Public Sub New(ByVal vSQL As String, ByVal vConnection As OleDbConnection)
      MyBase.New(vSQL, vConnection)
    End Sub

    ' OLE DB binds the "?" markers by position, so each takes the name of its parameter in turn.
    Public Overrides Function ExecuteNonQuery() As Integer
      If Parameters.Count > 0 Then
        Dim vParts() As String = CommandText.Split("?"c)
        CommandText = vParts(0)
        For I As Integer = 1 To vParts.Length - 1
          CommandText &= Parameters(I - 1).ParameterName & vParts(I)
        Next
      End If
      Try
        Return MyBase.ExecuteNonQuery()
      Catch ex As SqliteException
        Throw New OleDbException(ex)
      End Try
    End Function
  End Class

  Public Class OleDbDataAdapter
    Public Property SelectCommand As OleDbCommand

    Public Sub Fill(ByVal vDS As DataSet, Optional ByVal vName As String = "Table")
      Try
        SqliteStandIn.Fill(SelectCommand, vDS, vName)
      Catch ex As SqliteException
        Throw New OleDbException(ex)
      End Try
    End Sub

    Public Sub Dispose()
    End Sub
  End Class

  Public Class OleDbException
    Inherits Exception

    Public ReadOnly Property Errors As OleDbError()

    Friend Sub New(ByVal vCause As SqliteException)
      MyBase.New(vCause.Message, vCause)
      Errors = {New OleDbError With {.NativeError = vCause.SqliteErrorCode}}
    End Sub
  End Class

  Public Class OleDbError
    Public Property NativeError As Integer
  End Class

End Namespace
