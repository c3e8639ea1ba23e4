' Shared by the OleDb, SqlClient and MV stand-ins: SQLite, through Microsoft.Data.Sqlite, does
' their data work.
Friend Module SqliteStandIn

  ' An existing SQLite file, opened read-write: a missing one fails to open, as a missing database
  ' does, rather than being made.
  Function FileConnectionString(ByVal vFile As String) As String
    Return New SqliteConnectionStringBuilder With {.DataSource = vFile, .Mode = SqliteOpenMode.ReadWrite, .Pooling = False}.ToString
  End Function

  ' The SQL Server stand-in's database: the file <catalog>.db in the server's folder.
  Function CatalogFile(ByVal vServer As String, ByVal vCatalog As String) As String
    Return IO.Path.Combine(vServer, vCatalog & ".db")
  End Function

  Function Parts(ByVal vConnectionString As String) As DbConnectionStringBuilder
    Return New DbConnectionStringBuilder With {.ConnectionString = vConnectionString}
  End Function

  ' Adds each result set of the command to vDS as a table named vName, vName1, vName2 and so on.
  Sub Fill(ByVal vCommand As SqliteCommand, ByVal vDS As DataSet, ByVal vName As String)
    Using vReader As SqliteDataReader = vCommand.ExecuteReader()
      Dim I As Integer = 0
      Do While Not vReader.IsClosed
        Dim vTable As New DataTable(vName & If(I = 0, "", I.ToString))
        vTable.Load(vReader)
        vDS.Tables.Add(vTable)
        I += 1
      Loop
    End Using
  End Sub

End Module
