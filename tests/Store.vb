Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Data.Sqlite

''' <summary>
''' Makes the files the tests open, each test in a new lowercase folder under the temp folder.
''' </summary>
Module Store

    Function NewFolder() As String
        Dim vFolder As String = Path.Combine(Path.GetTempPath(), "pndat03-" & Guid.NewGuid.ToString("n"))
        Directory.CreateDirectory(vFolder)
        Return vFolder
    End Function

    ''' <summary>Makes the SQLite file vFile and runs vSQL in it.</summary>
    Function MakeDb(ByVal vFile As String, ByVal vSQL As String) As String
        Using vDb As New SqliteConnection("Data Source=" & vFile & ";Pooling=False")
            vDb.Open()
            Using vCommand As New SqliteCommand(vSQL, vDb)
                vCommand.ExecuteNonQuery()
            End Using
        End Using
        Return vFile
    End Function

    ''' <summary>Makes a resource database from src/SharedResource.sql, then runs vSQL in it.</summary>
    Function MakeRes(ByVal vFile As String, ByVal vSQL As String) As String
        Return MakeDb(vFile, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "SharedResource.sql")) & vSQL)
    End Function

    ''' <summary>
    ''' Encrypts vText as an ini's DbPassword is kept, for clsCryptography.DecryptData to read.
    ''' </summary>
    Function Encrypt(ByVal vText As String) As String
        Dim vHash() As Byte = SHA384.HashData(Encoding.UTF8.GetBytes("PnDat03 shared resource"))
        Using vDes As TripleDES = TripleDES.Create()
            vDes.Key = vHash.Take(24).ToArray
            Return Convert.ToBase64String(vDes.EncryptCbc(Encoding.UTF8.GetBytes(vText), vHash.Skip(24).Take(8).ToArray))
        End Using
    End Function

End Module
