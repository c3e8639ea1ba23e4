' Stand-in for GBSMV01.MVOperation, the MV database client, with the members PnDat03 calls. The
' database is the SQLite file <server folder>/<database>.db, or channel<N>.db in the current
' folder, and each MV file a table in it. A failure sets LastErrorCode and LastException, then
' throws.
Namespace GBSMV01

  Public Class MVOperation
    Private mDb As SqliteConnection

    Public Property LastErrorCode As Integer
    Public Property LastException As Exception

    Public Function MakeConnection(ByVal vServer As String, ByVal vUserID As String, ByVal vPassword As String, ByVal vDatabase As String, ByVal vFlag As Boolean, ByVal vTimeOut As Integer) As Boolean
      Return Connect(CatalogFile(vServer, vDatabase))
    End Function

    Public Function MakeConnection(ByVal vChannel As Integer) As Boolean
      Return Connect("channel" & vChannel & ".db")
    End Function

    ' Runs the statement vSQL.
    Public Function Execute(ByVal vProcName As String, ByVal vSQL As String) As Boolean
      Return Run(Sub() Call New SqliteCommand(vSQL, mDb).ExecuteNonQuery())
    End Function

    ' Runs the query vSQL and gives its rows as the table vProcName.
    Public Function Execute(ByVal vProcName As String, ByVal vSQL As String, ByRef rDS As DataSet) As Boolean
      Dim vDS As DataSet = rDS
      Return Run(Sub() Fill(New SqliteCommand(vSQL, mDb), vDS, vProcName))
    End Function

    ' Writes vDT's rows into the file vFile, vParams ("NAME=VALUE;NAME=VALUE") giving those fields
    ' on every row; rDS then gets the file's rows.
    Public Function Execute(ByVal vDT As DataTable, ByVal vFile As String, ByVal vParams As String, Optional ByRef rDS As DataSet = Nothing) As Boolean
      Dim vDS As New DataSet
      rDS = vDS
      Return Run(Sub()
                   Insert(vDT, vFile, vParams)
                   Fill(New SqliteCommand("SELECT * FROM [" & vFile & "]", mDb), vDS, vFile)
                 End Sub)
    End Function

    ' Writes each table's rows into the file of its name.
    Public Function Execute(ByVal vDS As DataSet) As Boolean
      Return Run(Sub()
                   For Each vDT As DataTable In vDS.Tables
                     Insert(vDT, vDT.TableName, "")
                   Next
                 End Sub)
    End Function

    Public Sub CloseConnection()
      mDb.Close()
    End Sub

    Public Sub Dispose()
      mDb.Dispose()
    End Sub

    Private Function Connect(ByVal vFile As String) As Boolean
      mDb = New SqliteConnection(FileConnectionString(vFile))
      Return Run(AddressOf mDb.Open)
    End Function

    ' Runs vWork; a failure sets LastErrorCode and LastException, then throws.
    Private Function Run(ByVal vWork As Action) As Boolean
      Try
        vWork()
        Return True
      Catch ex As SqliteException
        LastErrorCode = ex.SqliteErrorCode
        LastException = ex
        Throw
      End Try
    End Function

    Private Sub Insert(ByVal vDT As DataTable, ByVal vFile As String, ByVal vParams As String)
      Dim vFixed As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
      For Each vPair As String In vParams.Split(";"c, StringSplitOptions.RemoveEmptyEntries)
        vFixed(vPair.Split("="c)(0).Trim) = vPair.Substring(vPair.IndexOf("="c) + 1)
      Next
      For Each vRow As DataRow In vDT.Rows
        Dim vValues As New Dictionary(Of String, Object)(vFixed, StringComparer.OrdinalIgnoreCase)
        For Each vColumn As DataColumn In vDT.Columns
          If Not vFixed.ContainsKey(vColumn.ColumnName) Then vValues(vColumn.ColumnName) = vRow(vColumn)
        Next
        Dim vCommand As New SqliteCommand("INSERT INTO [" & vFile & "] ([" & String.Join("], [", vValues.Keys) & "]) VALUES (@p" & String.Join(", @p", Enumerable.Range(0, vValues.Count)) & ")", mDb)
        For Each vValue As Object In vValues.Values
          vCommand.Parameters.AddWithValue("@p" & vCommand.Parameters.Count, vValue)
        Next
        vCommand.ExecuteNonQuery()
      Next
    End Sub

  End Class

End Namespace
