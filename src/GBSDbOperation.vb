Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports GBSMV01
Imports System.Text

''' <summary>
''' Holds the in-memory shared-settings table loaded by OpenResFile and one open connection chosen
''' by MakeConnection. OpenResFile must succeed first, then MakeConnection, and CloseDB releases
''' everything. Most methods report failure through a False result together with GetLastErrorCode
''' and GetLastException rather than by throwing.
''' </summary>
Public Class GBSDbOperation

#Region "Private Data Members"
  ''' <summary>
  ''' This is the in-memory copy of the SectionKey table and is Nothing until OpenResFile succeeds.
  ''' AddResValue, AddSection and SetResValue write to the database only, so this copy does not show
  ''' their changes until OpenResFile runs again.
  ''' </summary>
  Private ResDataTable As DataTable
  ''' <summary>
  ''' Built by OpenResFile. Each write method opens a fresh connection with this string and closes
  ''' it again.
  ''' </summary>
  Private ResConnectStr, ResDbServer, ResDbUser, ResDbPassword, ResDbName As String
  Private SQLDB As SqlConnection
  Private MdbDB As OleDbConnection
  Private MVDb As MVOperation

#End Region

#Region "Constructors and Public Methods"

  '*****************************************************************
  'Purpose: Default constructor.
  'Inputs:  
  'Outputs: NA
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public Sub New()

  End Sub

#Region "Public Properties"
  Public ReadOnly Property DbConnected() As Boolean
    Get
      DbConnected = prp_DbConnected
    End Get
  End Property
  ''' <summary>
  ''' Set only at the end of MakeConnection and cleared by CloseDB. CloseDB closes a connection only
  ''' while this is True.
  ''' </summary>
  Private prp_DbConnected As Boolean = False

  Public ReadOnly Property DbName() As String
    Get
      DbName = prp_DbName
    End Get
  End Property
  Private prp_DbName As String

  Public ReadOnly Property DbType() As String
    Get
      DbType = prp_DbType
    End Get
  End Property
  Private prp_DbType As String

  Public ReadOnly Property DbServer() As String
    Get
      DbServer = prp_DbServer
    End Get
  End Property
  Private prp_DbServer As String

  Public ReadOnly Property DbUserID() As String
    Get
      DbUserID = prp_DbUserID
    End Get
  End Property
  Private prp_DbUserID As String

  Public ReadOnly Property DbPassword() As String
    Get
      DbPassword = prp_DbPassword
    End Get
  End Property
  Private prp_DbPassword As String

  Public ReadOnly Property DbTimeOut() As Integer
    Get
      DbTimeOut = prp_DbTimeOut
    End Get
  End Property
  Private prp_DbTimeOut As Integer


  '*****************************************************************
  'Purpose: Property to get DB Connection handle  
  'Inputs:  NA
  'Outputs: SqlConnection
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public ReadOnly Property GetDBConnection() As SqlConnection
    Get
      ' Type 1 means Access, whose connection lives in MdbDB, so there is no SqlConnection to
      ' return. Any other type returns SQLDB, which only the SQL Server path of MakeConnection
      ' sets.
      If DbType = 1 Then
        Return Nothing
      Else
        Return SQLDB
      End If
    End Get
  End Property

  '*****************************************************************
  'Purpose: To get Error code raised by last method call 
  'Inputs:  
  'Outputs: NA
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public ReadOnly Property GetLastErrorCode() As Integer
    Get
      GetLastErrorCode = prp_GetLastErrorCode
    End Get
  End Property
  Private prp_GetLastErrorCode As Integer

  '*****************************************************************
  'Purpose: To get the last raised exception after a method call that returns a boolean.
  'Inputs:  
  'Outputs: NA
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public ReadOnly Property GetLastException() As Exception
    Get
      ' The exception is only exposed while the error code is nonzero, so a stale exception left
      ' by an earlier call stays hidden after a successful one.
      If GotError Then
        Return prp_Exception
      Else
        Return Nothing
      End If
    End Get
  End Property
  Private prp_Exception As Exception

  '*****************************************************************
  'Purpose: Auxilariy properties  
  'Inputs:  
  'Outputs: NA
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public ReadOnly Property GotError() As Boolean
    Get
      ' Any nonzero code counts as an error. Codes raised by this class itself use vbObjectError,
      ' which is nonzero.
      Return (prp_GetLastErrorCode <> 0)
    End Get
  End Property

  '*****************************************************************
  'Purpose: To get the mv channel 
  'Inputs:  
  'Outputs: NA
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public ReadOnly Property MVChannel() As Integer
    Get
      Return prp_MVChannel
    End Get
  End Property
  ''' <summary>
  ''' Stays -1 unless MakeConnection picks a web-application channel.
  ''' </summary>
  Private prp_MVChannel As Integer = -1

  '*****************************************************************
  'Purpose: Whether or not it is using MV DB 
  'Inputs:  
  'Outputs: NA
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public ReadOnly Property IsMvDb() As Boolean
    Get
      Return prp_IsMvDb
    End Get
  End Property
  Private prp_IsMvDb As Boolean = False

  '*****************************************************************
  'Purpose: Whether or not it is running under web application.
  'Inputs:  
  'Outputs: NA
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public ReadOnly Property IsWebApp() As Boolean
    Get
      Return prp_IsWebApp
    End Get
  End Property
  Private prp_IsWebApp As Boolean = False


#End Region

  '*****************************************************************
  'Purpose: To add a section key into Shared resource db table
  'Inputs:  vSectionName - Section Name
  '         vSectionKey -  Section Key
  '         vKeyValue   - Value to be set to Key Value column.
  'Outputs: Return True if value is saved successfully
  '         If it returns False use GetLastErrorCode and GetLastException 
  '         to get info regarding error
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public Function AddResValue(ByVal vSectionName As String, ByVal vSectionKey As String, ByVal vKeyValue As String) As Boolean
    ' Writes straight to the resource database. Open is outside the Try, so a connection failure
    ' is thrown to the caller instead of being recorded in GetLastErrorCode.
    Dim RetVal As Boolean = False
    prp_GetLastErrorCode = 0

    Dim MyConnection As New OleDbConnection
    With MyConnection
      .ConnectionString = ResConnectStr
      .Open()
    End With

    Dim nRowsAffected As Integer
    Dim cmdUpdateTR As OleDbCommand
    Dim excError As OleDbException
    ' The value, section name and key are all trimmed before they are stored.
    vKeyValue = vKeyValue.Trim
    cmdUpdateTR = New OleDbCommand
    With cmdUpdateTR
      .CommandType = CommandType.Text
      .Connection = MyConnection
      ' OLE DB binds "?" markers by position and ignores parameter names. The parameters must
      ' therefore be added in the same order as the columns listed here.
      .CommandText = "INSERT INTO [SectionKey](SectionName, SectionKey, KeyValue) VALUES(?, ?, ?)"
      .Parameters.AddWithValue("@SectionName", vSectionName.Trim)
      .Parameters.AddWithValue("@SectionKey", vSectionKey.Trim)
      .Parameters.AddWithValue("@KeyValue", vKeyValue)
      Try
        nRowsAffected = .ExecuteNonQuery()
      Catch excError
        ' The first provider error's native code becomes the last error code.
        prp_GetLastErrorCode = excError.Errors(0).NativeError
        prp_Exception = excError
      End Try

      .Dispose()
    End With
    MyConnection.Close()
    MyConnection.Dispose()
    cmdUpdateTR = Nothing
    MyConnection = Nothing

    RetVal = (prp_GetLastErrorCode = 0)

    Return RetVal
  End Function

  '*****************************************************************
  'Purpose: To add a section name into Shared resource db table
  'Inputs:  vSectionName - Section Name
  'Outputs: Return True if new section is added successfully
  '         If it returns False use GetLastErrorCode and GetLastException 
  '         to get info regarding error
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public Function AddSection(ByVal vSectionName As String) As Boolean
    Dim RetVal As Boolean = False
    prp_GetLastErrorCode = 0

    ' Each call uses its own short-lived connection to the resource database, built from
    ' ResConnectStr.
    Dim MyConnection As New OleDbConnection
    With MyConnection
      .ConnectionString = ResConnectStr
      .Open()
    End With

    Dim nRowsAffected As Integer
    Dim cmdUpdateTR As OleDbCommand
    Dim excError As OleDbException
    cmdUpdateTR = New OleDbCommand
    With cmdUpdateTR
      .CommandType = CommandType.Text
      .Connection = MyConnection
      ' There is no column list, so this relies on the Section table having exactly one column.
      .CommandText = "INSERT INTO [Section] VALUES(?)"
      .Parameters.AddWithValue("@SectionName", vSectionName.Trim)
      Try
        nRowsAffected = .ExecuteNonQuery()
      Catch excError
        prp_GetLastErrorCode = excError.Errors(0).NativeError
        prp_Exception = excError
      End Try

      .Dispose()
    End With
    MyConnection.Close()
    MyConnection.Dispose()
    cmdUpdateTR = Nothing
    MyConnection = Nothing

    RetVal = (prp_GetLastErrorCode = 0)

    Return RetVal
  End Function


  '*****************************************************************
  'Purpose: To close connection and deallocate the object created.
  'Inputs:  
  'Outputs: NA
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  ' 06/19/13   Support mv db.
  '*****************************************************************
  Public Sub CloseDB()
    ' Resume Next lets every cleanup step run even when a handle is Nothing. For example, calling
    ' this before OpenResFile leaves ResDataTable Nothing, and its Dispose would otherwise stop
    ' the rest.
    On Error Resume Next

    If prp_DbConnected Then

      If IsMvDb Then
        MVDb.CloseConnection()
        MVDb.Dispose()
      Else
        If DbType = 1 Then
          With MdbDB
            .Close()
            .Dispose()
          End With
        Else
          With SQLDB
            .Close()
            .Dispose()
          End With
        End If
      End If
    End If

    ' The error code is not cleared here, so GotError still reflects the last call while
    ' GetLastException returns Nothing.
    prp_Exception = Nothing
    ResDataTable.Dispose()
    ResDataTable = Nothing

    MdbDB = Nothing
    SQLDB = Nothing
    MVDb = Nothing

    prp_DbConnected = False
    ' Clearing the resource connection string means AddResValue, AddSection and SetResValue need
    ' OpenResFile to run again after CloseDB.
    ResConnectStr = ""

    On Error GoTo 0
  End Sub

  '*****************************************************************
  'Purpose: To execute non-query sql command like Insert, Update or Delete etc.
  'Inputs:  vSQL - SQL string
  'Outputs: Return True if execute successful.
  '         If it return False use GetLastErrorCode and GetLastException 
  '         to get info regarding error
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '    04/29/13   Improve code and handling to g
  '    08/02/13   Do not allow this method to be used with MV database.
  '*****************************************************************
  Public Function ExecuteSQL(ByVal vSQL As String) As Boolean

    prp_GetLastErrorCode = 0
    prp_Exception = Nothing

    ' This overload refuses MV databases; MV callers use the overloads that take a stored
    ' procedure name.
    If IsMvDb Then
      ' vbObjectError marks errors raised by this class rather than by a database provider.
      prp_GetLastErrorCode = vbObjectError
      prp_Exception = New ApplicationException("This method is not applicable for MV database.")

    ElseIf DbType = 1 Then
      ' working with MS Access database.

      Dim cmdUpdateTR As OleDbCommand
      Dim excError As OleDbException
      cmdUpdateTR = New OleDbCommand
      With cmdUpdateTR
        .CommandText = vSQL
        .Connection = MdbDB

        Try
          .ExecuteNonQuery()
        Catch excError
          prp_GetLastErrorCode = excError.Errors(0).NativeError
          prp_Exception = excError
        End Try
        .Dispose()

        If Not prp_GetLastErrorCode = 0 Then GoTo ErrHandler
      End With
      cmdUpdateTR = Nothing
    Else
      ' working with SQL Server database.

      Dim cmdUpdateTR As SqlCommand
      Dim excError As SqlException
      cmdUpdateTR = New SqlCommand
      With cmdUpdateTR
        .CommandText = vSQL
        .Connection = SQLDB

        Try
          .ExecuteNonQuery()
        Catch excError
          prp_GetLastErrorCode = excError.Number
          prp_Exception = excError
        End Try
        .Dispose()

        If Not prp_GetLastErrorCode = 0 Then GoTo ErrHandler
      End With
      cmdUpdateTR = Nothing
    End If
    GoTo ExitHandler

ErrHandler:
    If prp_GetLastErrorCode = 0 Then
      prp_GetLastErrorCode = vbObjectError
      prp_Exception = New ApplicationException(Err.Description)
    End If

ExitHandler:
    Return (prp_GetLastErrorCode = 0)
  End Function

  '*****************************************************************
  'Purpose: To execute non-query sql command like Insert, Update or Delete etc.
  '         for mv database.
  'Inputs:  vSQL - SQL string
  '         vMVStoredProcName - Mv stored procedure name
  'Outputs: Return True if execute successful.
  '         If it return False use GetLastErrorCode and GetLastException 
  '         to get info regarding error
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '  08/01/13   Created.          
  '*****************************************************************
  Public Function ExecuteSQL(ByVal vSQL As String, ByVal vMVStoredProcName As String) As Boolean
    Dim RetVal As Boolean = False

    prp_GetLastErrorCode = 0
    prp_Exception = Nothing

    If IsMvDb Then
      ' working with MV database.
      Try
        ' A False result without an exception leaves GetLastErrorCode at 0. Only an exception is
        ' turned into vbObjectError.
        RetVal = MVDb.Execute(vMVStoredProcName, vSQL)
      Catch ex As Exception
        prp_GetLastErrorCode = vbObjectError
        prp_Exception = ex
      End Try

    Else
      prp_GetLastErrorCode = vbObjectError
      prp_Exception = New ApplicationException("This method is applicable for MV database only.")
    End If


    Return RetVal
  End Function
  '*****************************************************************
  'Purpose: To execute non-query sql command like Insert, Update or Delete etc.
  '         for mv database.
  'Inputs:  rDS - DataSet to use for update.
  '         vDT - Datatable 
  '         vMVStoredProcName - Mv stored procedure name
  '         vParams - Parameters in list.  Each item comma delimited 
  '                   example: CTYNO=01;CONO=01
  'Outputs: Return True if execute successful.
  '         If it return False use GetLastErrorCode and GetLastException 
  '         to get info regarding error
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '  08/01/13   Created.          
  '*****************************************************************
  Public Function ExecuteSQL(ByRef rDS As DataSet, ByVal vDT As DataTable, ByVal vMVStoredProcName As String, ByVal vParams As String) As Boolean
    ' The caller's data set is released before the call, so its old contents are gone whatever the
    ' outcome. The caller receives whatever MVDb.Execute leaves in rDS.
    Dim RetVal As Boolean = False

    'first release the dataset.
    Try
      rDS.Dispose()
    Catch ex As Exception

    End Try
    rDS = Nothing

    prp_GetLastErrorCode = 0

    If IsMvDb Then
      ' working with MV database.
      Try
        If MVDb.Execute(vDT, vMVStoredProcName, vParams, rDS) Then
          RetVal = True
        End If
      Catch ex As Exception
        prp_GetLastErrorCode = vbObjectError
        prp_Exception = ex
      End Try

    Else
      prp_GetLastErrorCode = vbObjectError
      prp_Exception = New ApplicationException("This method is applicable for MV database only.")
    End If

    Try
      ' vDT is passed ByVal, but the table object is shared, so the caller's table is disposed
      ' too. Setting vDT to Nothing below clears only the local reference.
      vDT.Dispose()
    Catch ex As Exception

    End Try
    vDT = Nothing


    Return RetVal
  End Function

  '*****************************************************************
  'Purpose: To execute non-query sql command like Insert, Update or Delete etc.
  '         for mv database.
  'Inputs:  vDS - Dataset  
  'Outputs: Return True if execute successful.
  '         If it return False use GetLastErrorCode and GetLastException 
  '         to get info regarding error
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '  08/01/13   Created.          
  '*****************************************************************
  Public Function ExecuteSQL(ByVal vDS As DataSet) As Boolean
    Dim RetVal As Boolean = False


    prp_GetLastErrorCode = 0

    If IsMvDb Then
      ' working with MV database.
      Try
        RetVal = MVDb.Execute(vDS)
      Catch ex As Exception
        prp_GetLastErrorCode = vbObjectError
        prp_Exception = ex
      End Try

    Else
      prp_GetLastErrorCode = vbObjectError
      prp_Exception = New ApplicationException("This method is applicable for MV database only.")
    End If


    Try
      ' The caller's data set is disposed after the call, even on success. The assignment below
      ' clears only the local reference.
      vDS.Dispose()
    Catch ex As Exception

    End Try
    vDS = Nothing


    Return RetVal
  End Function
  '*****************************************************************
  'Purpose: To execute non-query sql command like Insert, Update or Delete etc.
  '         for mv database.
  'Inputs:  vDT - DataTable 
  '         vMVStoredProcName - Mv stored procedure name
  '         vParams - Parameters in list.  Each item comma delimited 
  '                   example: CTYNO=01;CONO=01
  'Outputs: Return True if execute successful.
  '         If it return False use GetLastErrorCode and GetLastException 
  '         to get info regarding error
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '  08/01/13   Created.          
  '*****************************************************************
  Public Function ExecuteSQL(ByVal vDT As DataTable, ByVal vMVStoredProcName As String, ByVal vParams As String) As Boolean
    Dim RetVal As Boolean = False


    prp_GetLastErrorCode = 0

    If IsMvDb Then
      ' working with MV database.
      Try
        RetVal = MVDb.Execute(vDT, vMVStoredProcName, vParams)
      Catch ex As Exception
        prp_GetLastErrorCode = vbObjectError
        prp_Exception = ex
      End Try

    Else
      prp_GetLastErrorCode = vbObjectError
      prp_Exception = New ApplicationException("This method is applicable for MV database only.")
    End If


    Try
      ' The caller's table is disposed after the call. Setting vDT to Nothing clears only the
      ' local reference.
      vDT.Dispose()
    Catch ex As Exception

    End Try
    vDT = Nothing


    Return RetVal
  End Function

  '*****************************************************************
  'Purpose: To copy a section in resource file into a datatable.
  '         Generally, right after the call, make sure the reference
  '         to the datatable is empty.
  '         Please note that when reading from an open datatable with
  '         numerous calls it will be slower.
  '         Please make a copy if that is the situation.
  'Inputs:  SectionName - Section Name
  '         DT - DataTable
  'Outputs: Return True if section found.
  '         DT - Datatable with requested section found in resource file.
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '	08/15/13	 Clear datatable before processing
  '*****************************************************************
  Public Function GetResSectionValue(ByVal SectionName As String, ByRef DT As DataTable) As Boolean
    Dim DR, TheRow() As DataRow
    Dim theValue As Object()

    Try
      ' Any table the caller passed in is released. On a missing section, or before OpenResFile,
      ' DT comes back as Nothing.
      DT.Dispose()
    Catch excError As Exception
    End Try
    DT = Nothing

    GetResSectionValue = False
    If ResDataTable Is Nothing Then Exit Function


    ' Whether the match ignores case follows ResDataTable.CaseSensitive, which is False by
    ' default.
    TheRow = ResDataTable.Select("SectionName = '" & SectionName & "'")
    If TheRow.Length > 0 Then
      ' Clone copies only the schema. Rows are added from their value arrays, so the caller's
      ' table does not share rows with the resource table.
      DT = ResDataTable.Clone
      DT.TableName = SectionName
      For Each DR In TheRow
        theValue = DR.ItemArray
        DT.Rows.Add(theValue)
        theValue = Nothing
      Next
      GetResSectionValue = True
    End If
    TheRow = Nothing
    DR = Nothing
  End Function

  '*****************************************************************
  'Purpose: To copy an entire resource file into a datatable.
  '         Generally, right after the call, make sure the reference
  '         to the datatable is empty.
  'Inputs:  DT - DataTable
  'Outputs: Return True if the whole resource file is copied.
  '         DT - Datatable with opened resource file.
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public Function GetResSectionValue(ByRef DT As DataTable) As Boolean

    Try
      DT.Dispose()
    Catch excError As Exception
    End Try
    DT = Nothing

    GetResSectionValue = False
    If ResDataTable Is Nothing Then Exit Function
    ' Copy duplicates both schema and rows, so changes to the returned table do not reach the
    ' resource table.
    DT = ResDataTable.Copy
    Return True
  End Function

  '*****************************************************************
  'Purpose: To get a value from Shared resource
  'Inputs:  vSectionName - Section Name
  '         vSectionKey   - Key or row in section in  SharedConstants
  '         rKeyValue - Value to be returned.
  'Outputs: Return True if value is retrieved successfully
  '         If it returns False use GetLastErrorCode and GetLastException 
  '         to get info regarding error
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public Function GetResValue(ByVal vSectionName As String, ByVal vSectionKey As String, ByRef rKeyValue As String) As Boolean

    Dim TheRow() As DataRow

    On Error GoTo ErrHandler
    prp_GetLastErrorCode = 0
    ' A missing section or key returns False with GetLastErrorCode still 0. This separates
    ' not-found from a real failure, which sets the code.
    GetResValue = False
    rKeyValue = ""
    If ResDataTable Is Nothing Then GoTo ExitHandler

    TheRow = ResDataTable.Select("SectionName = '" & vSectionName & "' AND SectionKey = '" & vSectionKey & "'")
    If TheRow.Length > 0 Then
      ' Prefixing with "" turns a DBNull KeyValue into an empty string instead of failing the
      ' conversion.
      rKeyValue = "" & TheRow(0).Item("KeyValue")
      GetResValue = True
    End If

    GoTo ExitHandler
ErrHandler:
    prp_GetLastErrorCode = Err.Number
    prp_Exception = Err.GetException

ExitHandler:
    On Error GoTo 0
    TheRow = Nothing

  End Function

  '*****************************************************************
  'Purpose: To copy a section in resource file into a datatable.
  '         Generally, right after the call, make sure the reference
  '         to the datatable is empty.
  'Inputs:  SectionName - Section Name
  '         DT - DataTable
  'Outputs: Return True if section found.
  '         DT - Datatable with requested section found in resource file.
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  ' 08/23/13		 Changed the function to use the other GetResSectionValue 
  '*****************************************************************
  Public Function GetResValueSection(ByVal SectionName As String, ByRef DT As DataTable) As Boolean
    Return GetResSectionValue(SectionName, DT)
  End Function

  '*****************************************************************
  'Purpose: To make connection external db server  using connection
  '         string which was stored in MIS resource file.  vSectionName
  '         is used to determine applicable connnection string.
  'Inputs:  vSectionName - Section Name in MIS Resourcefile which has
  '                        Connection string
  'Outputs: if return False error code and desc are available by GetLastError
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public Function MakeConnection(ByVal vSectionName As String) As Boolean
    Return MakeConnection("", vSectionName, False)
  End Function

  '*****************************************************************
  'Purpose: To make connection external db server  using connection
  '         string which was stored in MIS resource file.  vSectionName
  '         is used to determine applicable connnection string.
  'Inputs:  vSectionName - Section Name in MIS Resourcefile which has
  '                        Connection string
  'Outputs: if return False error code and desc are available by GetLastError
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public Function MakeConnection(ByVal vAppPath As String, ByVal vSectionName As String) As Boolean
    Return MakeConnection(vAppPath, vSectionName, False)
  End Function

  '*****************************************************************
  'Purpose: To make connection external db server  using connection
  '         string which was stored in MIS resource file.  vSectionName
  '         is used to determine applicable connnection string.
  'Inputs:  vSectionName - Section Name in MIS Resourcefile which has
  '                        Connection string
  'Outputs: if return False error code and desc are available by GetLastError
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  ' 06/17/13   Support MV db.
  '    08/15/13   Added code to read dbTimeout and convert to an integer.
  '               It is then passed to mvOperation.makeconnection.
  '*****************************************************************
  Public Function MakeConnection(ByVal vAppPath As String, ByVal vSectionName As String, ByVal vIsMVDb As Boolean) As Boolean
    ' Requires a successful OpenResFile, because the connection settings are read from the
    ' in-memory resource table.
    Dim newconstr, keyName, dbPath, vCnStrSection As String
    Dim TheRows() As DataRow
    Dim I As Integer

    newconstr = ""
    dbPath = ""
    keyName = ""
    vCnStrSection = ""
    prp_GetLastErrorCode = 0

    vSectionName = vSectionName.Trim
    prp_IsMvDb = vIsMVDb
    ' The SQL Server connect timeout defaults to 180 seconds and is reset on every call.
    prp_DbTimeOut = 180

    ' The type is reset on every call, so a section without a dbtype key can never reuse the type
    ' from an earlier connection.
    prp_DbType = 0

    ' read each value of the connection string from resource file
    TheRows = ResDataTable.Select("SectionName = '" & vSectionName & "'")


    For I = 0 To TheRows.Length - 1
      ' Keys are matched after trimming and lower-casing, so "DbType" and " dbtype " both match.
      ' Values are used exactly as stored, without trimming.
      keyName = "" & TheRows(I).Item("SectionKey")
      keyName = keyName.Trim.ToLower
      vCnStrSection = "" & TheRows(I).Item("KeyValue")
      Select Case keyName
        Case "dbtype"
          If IsNumeric(vCnStrSection) Then
            prp_DbType = Integer.Parse(vCnStrSection)
          End If
        Case "servername"
          prp_DbServer = vCnStrSection
        ' A blank dbpath falls back to vAppPath. The path separator is appended unless the path
        ' already ends in it or in ":". For example, "C:\Data" becomes "C:\Data\" and "/data"
        ' becomes "/data/", while a bare drive such as "D:" is left as it is. If both are blank,
        ' dbPath stays empty and DbName is used on its own.
        Case "dbpath"
          If vCnStrSection.Length = 0 Then
            vCnStrSection = vAppPath.Trim
          End If
          If vCnStrSection.Length > 0 Then
            If vCnStrSection.EndsWith(Path.DirectorySeparatorChar) = False Then
              If vCnStrSection.EndsWith(":") = False Then
                vCnStrSection = vCnStrSection & Path.DirectorySeparatorChar
              End If
            End If
          End If
          dbPath = vCnStrSection

        Case "dbname" : prp_DbName = vCnStrSection
        Case "userid" : prp_DbUserID = vCnStrSection
        Case "password" : prp_DbPassword = vCnStrSection
        ' A connectstr key is accepted but ignored; the connection string is always rebuilt from
        ' the separate parts.
        Case "connectstr" : Exit Select
        Case "timeout"
          If IsNumeric(vCnStrSection) Then
            prp_DbTimeOut = Integer.Parse(vCnStrSection)
            ' A zero or negative timeout falls back to the 180-second default.
            If prp_DbTimeOut < 1 Then
              prp_DbTimeOut = 180
            End If
          End If

      End Select
    Next
    TheRows = Nothing
    Select Case DbType
      ' For Access the timeout is forced to 0 and the path is put in front of DbName, so the
      ' DbName property returns the full file path afterwards. For example, dbpath "C:\Data" and
      ' dbname "app.mdb" give "C:\Data\app.mdb".
      Case 1
        prp_DbTimeOut = 0
        prp_DbName = dbPath & DbName
        newconstr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DbName & ";Persist Security Info=False;Jet OLEDB:Database Password=" & DbPassword & ""
      Case 2
        newconstr = "Provider=SQLOLEDB.1;Persist Security Info=False;User Id=" & DbUserID & ";Password=" & DbPassword & ";Initial Catalog=" & DbName & ";Data Source=" & DbServer
        newconstr = "Persist Security Info=False;User Id=" & DbUserID & ";Password=" & DbPassword & ";Initial Catalog=" & DbName & ";Data Source=" & DbServer
        newconstr = newconstr & ";Connection Timeout=" & DbTimeOut.ToString

      ' Any other type fails, including the 0 left when the section has no numeric dbtype key. MV
      ' connections are checked here too, so an MV section still needs dbtype 1 or 2 to get past
      ' this point.
      Case Else
        Console.Beep()
        prp_GetLastErrorCode = vbObjectError
        prp_Exception = New ApplicationException("Invalid Database Type in Resource File. System quit.")
        GoTo ExitHandler
    End Select

    ' The MV flag is tested before DbType, so with vIsMVDb True neither MdbDB nor SQLDB is opened
    ' and only MVDb is created.
    If IsMvDb Then
      ' working with MV database.
      MVDb = New MVOperation()
      If IsWebApp Then
        ' working with web application.
        TheRows = ResDataTable.Select("SectionName = 'PelicanSetting' AND SectionKey = 'AppType'")
        ' The MV channel defaults to 1. A numeric AppType value in the PelicanSetting section
        ' gives AppType plus 1: AppType 0 gives channel 1 and AppType 2 gives channel 3. A
        ' non-numeric or missing value keeps 1.
        prp_MVChannel = 1
        If TheRows.Length > 0 Then
          If IsNumeric(TheRows(0).Item("KeyValue")) Then
            prp_MVChannel = Integer.Parse(TheRows(0).Item("KeyValue"))
            prp_MVChannel += 1
          End If
        End If
        If Not MVDb.MakeConnection(prp_MVChannel) Then prp_GetLastErrorCode = vbObjectError
      Else
        If Not MVDb.MakeConnection(prp_DbServer, prp_DbUserID, prp_DbPassword, prp_DbName, False, prp_DbTimeOut) Then prp_GetLastErrorCode = vbObjectError
      End If
      If GotError Then prp_Exception = MVDb.LastException

    ElseIf DbType = 1 Then
      ' working with MS Access database.
      MdbDB = New OleDbConnection
      With MdbDB
        .ConnectionString = newconstr
        Try
          .Open()
        Catch excError As OleDbException
          prp_GetLastErrorCode = excError.Errors(0).NativeError
          prp_Exception = excError
          GoTo ErrHandler
        End Try
      End With
    Else
      ' working with SQL Server database.
      Dim csBuilder As New SqlConnectionStringBuilder
      With csBuilder
        .ConnectTimeout = DbTimeOut
        .DataSource = DbServer
        .InitialCatalog = DbName
        .Password = DbPassword
        .PersistSecurityInfo = False
        ' With pooling on, Close returns the connection to the pool instead of dropping it.
        .Pooling = True
        .UserID = DbUserID
      End With
      SQLDB = New SqlConnection
      With SQLDB
        .ConnectionString = newconstr
        ' This assignment replaces the string set just above, so the builder's settings are what
        ' the connection actually uses.
        .ConnectionString = csBuilder.ToString
        Try
          .Open()
        Catch excError As SqlException
          prp_GetLastErrorCode = excError.Number
          prp_Exception = excError
          GoTo ErrHandler
        End Try
      End With
      csBuilder = Nothing
    End If
    GoTo ExitHandler

ErrHandler:
    If prp_GetLastErrorCode = 0 Then
      prp_GetLastErrorCode = Err.Number
      prp_Exception = Err.GetException
    End If

ExitHandler:
    ' DbConnected reflects only the result of this latest call.
    prp_DbConnected = (prp_GetLastErrorCode = 0)
    Return (prp_GetLastErrorCode = 0)
  End Function

  '*****************************************************************
  'Purpose: To open MS Access db resource file and bring all the 
  '         content in memory  for faster access and auto updation.
  'Inputs:  vResourceFile - MIS resource file to be opened
  '         vResPassword - MIS resource file password
  'Outputs: True - if succesful
  '         False - if not sucessful. Call GetLastError() for error details.
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public Function OpenResFile(ByVal vResourceFile As String, ByVal vResPassword As String) As Boolean
    Dim myInfo As clsCryptography
    Dim MyAdapter As OleDbDataAdapter
    Dim MyConnection As OleDbConnection
    Dim ResDS As DataSet
    Dim sSourceFile, sSourceFolder, sFileName As String
    Dim excErr As Exception
    Dim excError As OleDbException
    Dim excError1 As OleDbException

    prp_GetLastErrorCode = 0

    ' Lower-casing lets ".RES" match the extension test below. Windows file paths are not
    ' case-sensitive, so File.Exists is unaffected.
    vResourceFile = vResourceFile.Trim.ToLower
    vResPassword = vResPassword.Trim

    ' This is cleared first so that any failure below leaves no table, and the GetRes methods then
    ' return False.
    ResDataTable = Nothing

    If Not File.Exists(vResourceFile) Then
      ' Check file is in multires folder
      sSourceFolder = Path.Combine(Path.GetDirectoryName(vResourceFile), "multires")
      sFileName = Path.GetFileName(vResourceFile)
      sSourceFile = Path.Combine(sSourceFolder, sFileName)
      If File.Exists(sSourceFile) Then
        File.Copy(sSourceFile, vResourceFile)
      Else
        prp_GetLastErrorCode = vbObjectError
        prp_Exception = New ApplicationException("File (" & vResourceFile & ") not Found!!")
        Return False
      End If
    End If


    ' A .res file is opened as an Access database with its password. Any other file is read as an
    ' INI file whose SharedResource section points to a SQL Server database.
    If vResourceFile.EndsWith(".res") Then
      ResConnectStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _
                       vResourceFile & ";Persist Security Info=False;Jet OLEDB:Database Password=" & vResPassword
    Else
      myInfo = New clsCryptography
      ResDbName = LoadINISetting(vResourceFile, "SharedResource", "DbName", "")
      Try
        ' The stored password is decrypted first. A decryption failure leaves the error code at 0,
        ' so it is reported below as "Unable to open resource file".
        ResDbPassword = myInfo.DecryptData(LoadINISetting(vResourceFile, "SharedResource", "DbPassword", ""))
      Catch excErr
        GoTo ErrHandler
      End Try
      ResDbUser = LoadINISetting(vResourceFile, "SharedResource", "UserID", "")
      ResDbServer = LoadINISetting(vResourceFile, "SharedResource", "ServerName", "")
      ResConnectStr = "Provider=SQLOLEDB.1;Persist Security Info=False;User Id=" & ResDbUser & _
                             ";Initial Catalog=" & ResDbName & ";Data Source=" & ResDbServer & ";Password=" & ResDbPassword
    End If

    MyConnection = New OleDbConnection(ResConnectStr)
    Try
      MyConnection.Open()
    Catch excError
      MyConnection.Dispose()
      prp_GetLastErrorCode = excError.Errors(0).NativeError
      prp_Exception = excError
      GoTo ErrHandler
    End Try

    ResDS = New DataSet
    MyAdapter = New OleDbDataAdapter
    With MyAdapter
      ' The whole SectionKey table is loaded. Other methods rely on its SectionName, SectionKey
      ' and KeyValue columns.
      .SelectCommand = New OleDbCommand("SELECT SectionKey.* FROM SectionKey", MyConnection)
      Try
        .Fill(ResDS, "SectionKey")
      Catch excError1
        ResDS.Dispose()
        MyAdapter.Dispose()
        MyConnection.Close()
        MyConnection.Dispose()
        prp_GetLastErrorCode = excError1.Errors(0).NativeError
        prp_Exception = excError1
        GoTo ErrHandler
      End Try
      MyAdapter.Dispose()
      MyConnection.Close()
      MyConnection.Dispose()
      If ResDS.Tables.Count > 0 Then
        ResDataTable = ResDS.Tables("SectionKey")
        ResDS.Dispose()
      Else
        GoTo ErrHandler
      End If
    End With
    GoTo ExitHandler

' Every failure path ends here. If no provider code was recorded, a vbObjectError code and a
' generic message are set.
ErrHandler:
    ResDataTable = Nothing
    If prp_GetLastErrorCode = 0 Then
      prp_GetLastErrorCode = vbObjectError
      prp_Exception = New ApplicationException("Unable to open resource file (" & vResourceFile & ").")
    End If

ExitHandler:
    myInfo = Nothing
    MyConnection = Nothing
    MyAdapter = Nothing
    ResDS = Nothing
    Return (prp_GetLastErrorCode = 0)
  End Function

  '*****************************************************************
  'Purpose: To open MS Access db resource file and bring all the 
  '         content in memory  for faster access and auto updation.
  'Inputs:  vResourceFile - MIS resource file to be opened
  '         vResPassword - MIS resource file password
  '         dsSharePelican - Mis resource file content will be brought
  '                          into this dataset.
  'Outputs: True - if succesful
  '         False - if not sucessful. Call GetLastError() for error details.
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public Function OpenResFile(ByVal vResourceFile As String, _
                              ByVal vResPassword As String, _
                              ByRef dsSharePelican As DataSet) As Boolean

    ' The caller's data set is released first. On failure the caller gets Nothing back.
    Try
      dsSharePelican.Dispose()
    Catch ex As Exception

    End Try
    dsSharePelican = Nothing

    If OpenResFile(vResourceFile, vResPassword) Then
      dsSharePelican = New DataSet
      ' This renames the shared table itself, not just the copy, so later copies taken by
      ' GetResSectionValue(DT) also carry this name.
      ResDataTable.TableName = "SharedPelican"
      dsSharePelican.Tables.Add(ResDataTable.Copy)
      Return True
    Else
      Return False
    End If

  End Function

  '*****************************************************************
  'Purpose: To open record set
  'Inputs:  rDS - Data set to be returned
  '         vSQL - SQL string
  'Outputs: True - if succesful
  '         False - if not sucessful. Call GetLastError() for error details.
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  ' 02/14/07   Changed to work with file and file parameter if mv db.
  ' 06/01/13   Added support for MVDb.
  ' 08/26/13	 Check rDS to see if it is not Nothing. If it is not then release it.
  '*****************************************************************
  Public Function OpenRs(ByRef rDS As DataSet, ByVal vSQL As String) As Boolean
    ' MV callers must use the overload that takes a stored procedure name.
    If IsMvDb Then
      prp_GetLastErrorCode = vbObjectError
      prp_Exception = New ApplicationException("This method is not applicable for MV database.")
      Return False
    End If

    Return OpenRs(rDS, vSQL, "")
  End Function

  '*****************************************************************
  'Purpose: To open record set
  'Inputs:  rDS - Data set to be returned
  '         vSQL - SQL string
  '         vMVStoredProcName - Mv stored procedure name
  'Outputs: True - if succesful
  '         False - if not sucessful. Call GetLastError() for error details.
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '08/26/13		 Check rDS to see if it is not Nothing. If it is not then release it.
  '*****************************************************************
  Public Function OpenRs(ByRef rDS As DataSet, ByVal vSQL As String, ByVal vMVStoredProcName As String) As Boolean
    prp_GetLastErrorCode = 0


    ' Any existing data set is released and a new empty one is always returned, even when the
    ' query fails.
    If Not rDS Is Nothing Then
      rDS.Dispose()
      rDS = Nothing
    End If
    rDS = New DataSet

    If IsMvDb Then
      ' working with MV database.
      Try
        If Not MVDb.Execute(vMVStoredProcName, vSQL, rDS) Then
          prp_GetLastErrorCode = vbObjectError
          prp_Exception = MVDb.LastException
        End If
      Catch ex As Exception
        ' On an exception, the error details come from MVDb's own LastErrorCode and LastException
        ' rather than from ex.
        prp_GetLastErrorCode = MVDb.LastErrorCode
        prp_Exception = MVDb.LastException
      End Try

    ElseIf DbType = 1 Then
      ' working with MS Access database.
      Dim MyCommand As OleDbCommand
      Dim MyAdapter As OleDbDataAdapter
      Dim excError As OleDbException

      MyCommand = New OleDbCommand(vSQL, MdbDB)
      MyAdapter = New OleDbDataAdapter
      With MyAdapter
        .SelectCommand = MyCommand
        Try
          ' Filling without a table name gives the result sets the default names Table, Table1,
          ' Table2 and so on. The table-naming overload renames them by position.
          .Fill(rDS)
        Catch excError
          prp_GetLastErrorCode = excError.Errors(0).NativeError
          prp_Exception = excError
        End Try
        .Dispose()
        MyCommand.Dispose()

        If Not prp_GetLastErrorCode = 0 Then GoTo ErrHandler
      End With
    Else

      ' working with SQL Server database.
      Dim MyCommand As SqlCommand
      Dim MyAdapter As SqlDataAdapter
      Dim excError As SqlException

      MyCommand = New SqlCommand(vSQL, SQLDB)
      MyAdapter = New SqlDataAdapter
      With MyAdapter
        .SelectCommand = MyCommand
        Try
          .Fill(rDS)
        Catch excError
          prp_GetLastErrorCode = excError.Number
          prp_Exception = excError
        End Try
        .Dispose()
        MyCommand.Dispose()

        If Not prp_GetLastErrorCode = 0 Then GoTo ErrHandler
      End With

    End If
    GoTo ExitHandler

ErrHandler:
    If prp_GetLastErrorCode = 0 Then
      prp_GetLastErrorCode = Err.Number
      prp_Exception = Err.GetException
    End If

ExitHandler:
    Return (prp_GetLastErrorCode = 0)
  End Function

  '*****************************************************************
  'Purpose: To open record set and give names to tables in data
  '         set.  Table name needs to be separated by comma if there
  '         are more than one.  Name should be given in the order 
  '         which is being done in vSQL.
  '
  'Inputs:  rDS - Data set to be returned
  '         vSQL - SQL string
  '         vTableNames - table names in an array.
  'Outputs: True - if succesful
  '         False - if not sucessful. Call GetLastError() for error details.
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  ' 06/01/13   Added support for MVDb.
  ' 08/26/13	 Check rDS to see if it is not Nothing. If it is not then release it.
  '*****************************************************************
  Public Function OpenRs(ByRef rDS As DataSet, ByVal vSQL As String, ByVal vTableNames() As String) As Boolean
    If IsMvDb Then
      prp_GetLastErrorCode = vbObjectError
      prp_Exception = New ApplicationException("This method is not applicable for MV database.")
      Return False
    End If

    Return OpenRs(rDS, vSQL, vTableNames, "")
  End Function

  '*****************************************************************
  'Purpose: To open record set and give names to tables in data
  '         set.  Table name needs to be separated by comma if there
  '         are more than one.  Name should be given in the order 
  '         which is being done in vSQL.
  '
  'Inputs:  rDS - Data set to be returned
  '         vSQL - SQL string
  '         vTableNames - table names in an array.
  'Outputs: True - if succesful
  '         False - if not sucessful. Call GetLastError() for error details.
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  ' 08/26/13	 Check rDS to see if it is not Nothing. If it is not then release it.
  '*****************************************************************
  Public Function OpenRs(ByRef rDS As DataSet, ByVal vSQL As String, ByVal vTableNames() As String, ByVal vMVStoredProcName As String) As Boolean

    Dim I, X As Integer
    Dim Result As Boolean = False


    rDS = New DataSet
    Result = OpenRs(rDS, vSQL, vMVStoredProcName)
    If Result Then
      ' Names are applied by position. Extra names or extra tables are ignored, and a blank name
      ' keeps the default. For example, three tables with names {"A", ""} end up as "A", "Table1"
      ' and "Table2".
      If rDS.Tables.Count > 0 And vTableNames.Length > 0 Then
        X = System.Math.Min(rDS.Tables.Count, vTableNames.Length) - 1
        For I = 0 To X
          If vTableNames(I).Trim <> "" Then
            rDS.Tables(I).TableName = vTableNames(I).Trim
          End If
        Next
      End If
    End If
    OpenRs = Result

  End Function

  '*****************************************************************
  'Purpose: To open record set with one table in data set and give
  '         name to table.
  'Inputs:  rDT - Data table to be returned
  '         vSQL - SQL string
  '         vTableName - Table name.
  'Outputs: True - if succesful
  '         False - if not sucessful. Call GetLastError() for error details.
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  ' 06/01/13   Added support for MVDb.
  '*****************************************************************
  Public Function OpenRs(ByRef rDT As DataTable, ByVal vSQL As String, ByVal vTableName As String) As Boolean
    If IsMvDb Then
      prp_GetLastErrorCode = vbObjectError
      prp_Exception = New ApplicationException("This method is not applicable for MV database.")
      Return False
    End If

    Return OpenRs(rDT, vSQL, vTableName, "")
  End Function

  '*****************************************************************
  'Purpose: To open record set with one table in data set and give
  '         name to table.
  'Inputs:  rDT - Data table to be returned
  '         vSQL - SQL string
  '         vTableName - Table name.
  'Outputs: True - if succesful
  '         False - if not sucessful. Call GetLastError() for error details.
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public Function OpenRs(ByRef rDT As DataTable, ByVal vSQL As String, ByVal vTableName As String, ByVal vMVStoredProcName As String) As Boolean
    Dim strTable() As String = {vTableName}
    Dim dsTmp As DataSet = Nothing
    Dim blRet As Boolean = False

    ' dsTmp starts as Nothing; the called overload creates the data set.
    blRet = OpenRs(dsTmp, vSQL, strTable, vMVStoredProcName)

    If blRet Then
      ' On failure rDT is left as the caller passed it. On success it is replaced by a copy of the
      ' first table, or by an empty table if the query returned none.
      If dsTmp.Tables.Count > 0 Then
        If Not rDT Is Nothing Then
          Try
            rDT.Dispose()
            rDT = Nothing
          Catch excError As Exception

          End Try
        End If
        ' A copy is taken because dsTmp is disposed below and must not own the returned table.
        rDT = dsTmp.Tables(0).Copy
      Else
        rDT = New DataTable
      End If
    End If

    Try
      dsTmp.Dispose()
    Catch excError As Exception

    End Try

    dsTmp = Nothing

    Return blRet

  End Function

  '*****************************************************************
  'Purpose: To set a value from Shared resource
  'Inputs:  vSectionName - Section Name
  '         vSectionKey   - Key or row in section in  SharedConstants
  '         vKeyValue - Value to set
  'Outputs: Return True if value is saved successfully
  '         If it returns False use GetLastErrorCode and GetLastException 
  '         to get info regarding error
  'Ecl:     VB 1.0
  '----------------------------------------------------------------
  'Modification history:
  '
  ' Date       Reason
  '*****************************************************************
  Public Function SetResValue(ByVal vSectionName As String, ByVal vSectionKey As String, ByVal vKeyValue As String) As Boolean

    ' Updates the resource database only; the in-memory table keeps its old value.
    Dim RetVal As Boolean = False

    prp_GetLastErrorCode = 0

    Dim MyConnection As New OleDbConnection
    With MyConnection
      .ConnectionString = ResConnectStr
      .Open()
    End With

    Dim nRowsAffected As Integer
    Dim cmdUpdateTR As OleDbCommand
    Dim excError As OleDbException
    vKeyValue = vKeyValue.Trim
    cmdUpdateTR = New OleDbCommand
    With cmdUpdateTR
      .CommandType = CommandType.Text
      .Connection = MyConnection
      ' The parameters are positional, so KeyValue must be added first, then SectionName, then
      ' SectionKey, matching the order of the markers.
      .CommandText = "UPDATE SectionKey SET KeyValue = ? WHERE SectionName = ? AND SectionKey = ?"
      .Parameters.AddWithValue("@KeyValue", vKeyValue)
      .Parameters.AddWithValue("@SectionName", vSectionName.Trim)
      .Parameters.AddWithValue("@SectionKey", vSectionKey.Trim)
      Try
        nRowsAffected = .ExecuteNonQuery()
      Catch excError
        prp_GetLastErrorCode = excError.Errors(0).NativeError
        prp_Exception = excError
      End Try

      .Dispose()
    End With
    MyConnection.Close()
    MyConnection.Dispose()
    cmdUpdateTR = Nothing
    MyConnection = Nothing

    ' Success depends only on the error code. An UPDATE that matches no row still returns True,
    ' because nRowsAffected is not checked.
    RetVal = (prp_GetLastErrorCode = 0)

    Return RetVal
  End Function
#End Region

#Region "Private Methods"
  ''' <summary>
  ''' This is the ANSI Win32 INI reader. nSize is the buffer size in characters.
  ''' </summary>
  Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" ( _
   <MarshalAs(UnmanagedType.LPStr)> ByVal lpApplicationname As String, _
   <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, _
   <MarshalAs(UnmanagedType.LPStr)> ByVal lpDefault As String, _
   ByVal lpReturnedString As StringBuilder, _
   ByVal nSize As Integer, _
   <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String _
   ) As Integer

  Private Function LoadINISetting(ByVal vGBSServerINI As String, _
                               ByVal vApplicationName As String, _
                               ByVal vKeyName As String, _
                               ByVal vDefaultValue As String) As String
    ' Values longer than the 256-character buffer are cut short by the API.
    Dim strBuffer As New StringBuilder(256)
    Dim setting As String
    ' The default value is returned when the section or key is missing.
    GetPrivateProfileString(vApplicationName, vKeyName, vDefaultValue, strBuffer, strBuffer.Capacity, vGBSServerINI)
    setting = StringFromBuffer(strBuffer.ToString)
    strBuffer = Nothing
    LoadINISetting = setting

  End Function
  Private Function StringFromBuffer(ByVal vBuffer As String) As String
    Dim nullChrPos As Integer = vBuffer.IndexOf(vbNullChar)
    If nullChrPos > 0 Then
      StringFromBuffer = vBuffer.Substring(0, nullChrPos - 1)
    Else
      StringFromBuffer = vBuffer
    End If
  End Function

#End Region

End Class
