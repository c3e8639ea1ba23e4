''' <summary>
''' Does what a calling program does: opens a resource file, connects to the database that one of
''' its sections describes, and prints each row of a query.
''' Usage: Example resource-file password section "SELECT ..."
''' </summary>
Module Program

  Function Main(ByVal vArgs() As String) As Integer
    Dim vDb As New GBSDbOperation
    Dim vDS As DataSet = Nothing

    If vDb.OpenResFile(vArgs(0), vArgs(1)) AndAlso vDb.MakeConnection(vArgs(2)) AndAlso vDb.OpenRs(vDS, vArgs(3)) Then
      For Each vRow As DataRow In vDS.Tables(0).Rows
        Console.WriteLine(String.Join(" | ", vRow.ItemArray))
      Next
      vDb.CloseDB()
      Return 0
    End If

    Console.WriteLine(vDb.GetLastException.Message)
    vDb.CloseDB()
    Return 1
  End Function

End Module
