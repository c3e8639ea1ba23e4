''' <summary>
''' Wraps one settings store chosen at open time: an ini file through the Win32 profile calls, or a
''' password-protected .res database through GBSDbOperation. Every accessor throws until
''' OpenResFile succeeds.
''' </summary>
Public Class TELLAVELLocalRes

    ''' <summary>
    ''' Values reported by ResourceType: resError while no store is open or after a failed open,
    ''' resIni for an ini file, and resRes for a .res database.
    ''' </summary>
    Public Enum ResType
        resError = 0
        resIni = 1
        resRes = 2
    End Enum

    ''' <summary>
    ''' Holds the full path that OpenResFile picked. It is lower-cased, with its extension replaced
    ''' by .ini or .res. The profile calls and every error message use it. It stays Nothing until
    ''' the first open.
    ''' </summary>
    Private LocalResFile As String

    ''' <summary>
    ''' A reusable buffer for GetPrivateProfileString. Its Capacity (256 when created) is passed as
    ''' nSize, so longer ini values come back cut to fit.
    ''' </summary>
    Dim mstrResult As New System.Text.StringBuilder(256)
    ''' <summary>
    ''' mblnNotOpen and mblnClassError both start True. OpenResFile sets both to the inverse of its
    ''' result, and CloseDB sets both back to True. Each accessor checks both before touching the
    ''' store.
    ''' </summary>
    Dim mblnNotOpen As Boolean = True
    Dim mblnClassError As Boolean = True
    ''' <summary>
    ''' When True, each accessor takes the ini branch. When False, calls go to mdatResource.
    ''' </summary>
    Dim mblnIniFileFound As Boolean = False

    ''' <summary>
    ''' Created only when a .res file is chosen. It is kept across reopens because OpenResFile
    ''' creates it only when it is Nothing. CloseDB releases it.
    ''' </summary>
    Private mdatResource As GBSDbOperation

    Private Declare Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionA" _
      (ByVal lpAppName As String, _
       ByVal lpReturnedString As String, _
       ByVal nSize As Long, _
       ByVal lpFileName As String) _
       As Long

    ''' <summary>
    ''' Returns the count of characters copied, excluding the terminator. A missing key yields the
    ''' empty default and 0, and so does a key whose value is empty.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpApplicationname As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Returns nonzero on success. It creates the file, section or key as needed and replaces any
    ''' existing value.
    ''' </summary>
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpApplicationname As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpString As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' lpString becomes the whole body of the named section, replacing whatever keys it held.
    ''' </summary>
    Private Declare Function WritePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileSectionA" _
      (<MarshalAs(UnmanagedType.LPStr)> ByVal lpAppName As String, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal lpString As String, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String) _
       As Integer

    ''' <summary>
    ''' All three arguments are trimmed before writing in either backend, so surrounding spaces are
    ''' never stored. The result is the API's nonzero test for ini, or GBSDbOperation's own result
    ''' for .res.
    ''' </summary>
    Public Function AddResValue( _
        ByVal SectionName As String, _
        ByVal SectionKey As String, _
        ByVal KeyValue As String) _
        As Boolean

        '========================================================================
        '   adds a key and new value to a section.  if key already exists this
        '   routine will replace the current value.
        '========================================================================

        Dim vRet As Integer
        Dim vRetVal As Boolean = False

        ' Clearing Err here means the handler's Err.Number test sees only errors raised after this
        ' point.
        Err.Clear()
        If mblnNotOpen Then
            Throw New ApplicationException("Resource file not open yet.")
        End If

        If mblnClassError Then
            Throw New ApplicationException("Error occured when try to open resource file.")
        End If

        With Me
            ' Any runtime error from here on jumps to ErrCls, which always throws. The GoTo EndAdd
            ' below skips the handler on the normal path, so a failed write returns False instead
            ' of throwing.
            On Error GoTo ErrCls

            If mblnIniFileFound Then

                vRet = WritePrivateProfileString(SectionName.Trim, SectionKey.Trim, KeyValue.Trim, LocalResFile)
                vRetVal = (vRet <> 0)

            Else
                vRetVal = mdatResource.AddResValue(SectionName.Trim, SectionKey.Trim, KeyValue.Trim)
            End If

        End With

        GoTo EndAdd

ErrCls:

        If Err.Number = 0 Then
            Throw New ApplicationException("Invalid Section Name : " & SectionName & ". No value save.")
        End If

        Throw New ApplicationException("Error accessing Resource file (" & LocalResFile & ")." & vbCrLf & vbCrLf & Err.Description)

EndAdd:

        AddResValue = vRetVal

        On Error GoTo 0

    End Function

    ''' <summary>
    ''' The ini branch passes SectionName untrimmed, while the .res branch trims it, so names with
    ''' surrounding spaces are stored differently in the two backends.
    ''' </summary>
    Public Function AddSection( _
        ByVal SectionName As String) _
        As Boolean

        '========================================================================
        '   creates a new section in the ini file
        '   file is located at vLocalResFile
        '   if the file already contains a section by this name, this function will
        '   not return an error to the caller
        '========================================================================

        Dim vRet As Integer
        Dim vRetVal As Boolean = False

        If mblnNotOpen Then
            Throw New ApplicationException("Resource file not open yet.")
        End If

        If mblnClassError Then
            Throw New ApplicationException("Error occured when try to open resource file.")
        End If


        With Me
            On Error GoTo ErrCls

            If mblnIniFileFound Then
                ' An empty body writes the section header with no keys. If the section already
                ' exists, its keys are replaced by that empty body.
                vRet = WritePrivateProfileSection(SectionName, "", LocalResFile)
                vRetVal = (vRet <> 0)

            Else
                vRetVal = mdatResource.AddSection(SectionName.Trim)

            End If

        End With

        GoTo EndAdd

ErrCls:

        If Err.Number = 0 Then
            Throw New ApplicationException("Section Name : '" & SectionName & "' already exist.")
        End If

        Throw New ApplicationException("Error accessing Resource file (" & LocalResFile & ")." & vbCrLf & vbCrLf & Err.Description)

EndAdd:

        AddSection = vRetVal

        On Error GoTo 0

    End Function

    ''' <summary>
    ''' This does nothing unless an open succeeded. For .res it closes and releases mdatResource.
    ''' For ini there is nothing to release, since each profile call opens the file itself. Any
    ''' error while closing is ignored through Resume Next.
    ''' </summary>
    Public Sub CloseDB()

        If mblnNotOpen Then
            Exit Sub
        End If

        If mblnClassError Then
            Exit Sub
        End If

        With Me

            On Error Resume Next
            If Not mblnIniFileFound Then
                mdatResource.CloseDB()
                mdatResource = Nothing
            End If

            ' Resetting both flags makes every accessor throw again, and lets a later OpenResFile
            ' open a different file.
            mblnClassError = True
            mblnNotOpen = True

            On Error GoTo 0

        End With

    End Sub

    ''' <summary>
    ''' There is no jump before ErrCls, so the normal path falls into it. A True result returns
    ''' True, and a False result throws. For example, a missing ini key gives vRet 0, so vRetVal is
    ''' False and Err.Number is 0, which throws the "Invalid Section Name" message. The method
    ''' therefore either returns True or throws.
    ''' </summary>
    Public Function GetResValue( _
        ByVal vSectionName As String, _
        ByVal vSectionKey As String, _
        ByRef rKeyValue As String) _
        As Boolean

        '========================================================================
        '   retrieves the value from a section (vSectionName)
        '   for a specific key (vSectionKey).
        '   value is returned to the caller (rKeyValue)
        '========================================================================

        Dim vRet As Integer

        Dim vRetVal As Boolean = False
        Dim vTmpStr As String = ""

        Err.Clear()
        ' Cleared first so the caller's variable holds "" whenever this method throws.
        rKeyValue = ""
        If mblnNotOpen Then
            Throw New ApplicationException("Resource file not open yet.")
        End If

        If mblnClassError Then
            Throw New ApplicationException("Error occured when try to open resource file.")
        End If

        With Me
            On Error GoTo ErrCls

            If mblnIniFileFound Then

                vRet = GetPrivateProfileString(vSectionName, vSectionKey, "", mstrResult, mstrResult.Capacity, LocalResFile)

                ' The text is trimmed, then cut at the first null character before use.
                vTmpStr = StringFromBuffer(mstrResult.ToString.Trim)
                vRetVal = (vRet <> 0)

            Else

                vRetVal = mdatResource.GetResValue(vSectionName, vSectionKey, vTmpStr)

            End If

            ' Values from both backends are trimmed before being handed back.
            rKeyValue = vTmpStr.Trim

        End With

ErrCls:

        If vRetVal Then
        Else
            If Err.Number = 0 Then
                Throw New ApplicationException("Invalid Section Name : " & vSectionName & ", or Key:" & vSectionKey & ". No value retrieved.")

            End If

            Throw New ApplicationException("Error accessing Resource file (" & LocalResFile & ")." & vbCrLf & vbCrLf & Err.Description)

        End If

        GetResValue = vRetVal

        On Error GoTo 0

    End Function

    ''' <summary>
    ''' If a store is already open, this returns True at once and ignores the new path. Otherwise it
    ''' derives sibling .ini and .res names from the path. When neither exists locally, it copies
    ''' one in from a MultiRes subfolder. It prefers ini over res. A failed .res open leaves both
    ''' flags True, so the accessors keep throwing.
    ''' </summary>
    Public Function OpenResFile( _
            ByVal vResourceFile As String, _
            ByVal vPassword As String) _
            As Boolean

        Dim vBaseName As String = ""
        Dim vLastPos As Integer
        Dim vIniFile As String = ""
        Dim vResFile As String = ""
        Dim vShareResPath As String = ""
        Dim vShareIniFile As String = ""
        Dim vShareResFile As String = ""

        If Not mblnNotOpen Then
            Return True
        End If

        OpenResFile = False

        vResourceFile = vResourceFile.Trim.ToLower
        vPassword = vPassword.Trim

        vLastPos = vResourceFile.LastIndexOf(".")
        ' The extension is cut at the last dot only when that dot is past position 0. For example,
        ' "C:\App\Cfg.DAT" becomes the base "c:\app\cfg", giving c:\app\cfg.ini and
        ' c:\app\cfg.res.
        If vLastPos > 0 Then
            vBaseName = vResourceFile.Substring(0, vLastPos)
        Else
            vBaseName = vResourceFile

        End If

        vIniFile = vBaseName & ".ini"
        vResFile = vBaseName & ".res"

        If System.IO.File.Exists(vIniFile) OrElse System.IO.File.Exists(vResFile) Then
        Else
            ' vLastPos now marks the last separator and is reused for both substrings, because
            ' both file names share the directory prefix of vBaseName. For example, for
            ' "c:\app\cfg.dat" the separator is at 6, so the shared copy sought is
            ' "c:\app\MultiRes\cfg.ini". A path with no separator gives -1, and Substring then
            ' throws.
            vLastPos = vResourceFile.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
            vShareResPath = vResourceFile.Substring(0, vLastPos) & System.IO.Path.DirectorySeparatorChar & "MultiRes" & System.IO.Path.DirectorySeparatorChar

            vShareIniFile = vShareResPath & vIniFile.Substring(vLastPos + 1)
            If System.IO.File.Exists(vShareIniFile) Then
                ' The shared ini is checked first. The shared .res is looked for only if no shared
                ' ini exists.
                System.IO.File.Copy(vShareIniFile, vIniFile)
            Else
                vShareResFile = vShareResPath & vResFile.Substring(vLastPos + 1)
                If System.IO.File.Exists(vShareResFile) Then
                    System.IO.File.Copy(vShareResFile, vResFile)
                End If
            End If

        End If

        ' If both files exist, the ini is used and the .res is ignored.
        If System.IO.File.Exists(vIniFile) Then
            LocalResFile = vIniFile
            mblnIniFileFound = True
            OpenResFile = True

        ElseIf System.IO.File.Exists(vResFile) Then
            LocalResFile = vResFile
            mblnIniFileFound = False

            If mdatResource Is Nothing Then
                mdatResource = New GBSDbOperation
            End If

            Try
                OpenResFile = mdatResource.OpenResFile(LocalResFile, vPassword)
            Catch ex As Exception
                Throw ex
            End Try

        Else

            Throw New ApplicationException("Either '" & vBaseName & ".ini' or '" & _
                                           vBaseName & ".res' was not found.")

        End If

        mblnNotOpen = Not (OpenResFile)
        mblnClassError = Not (OpenResFile)

    End Function

    ''' <summary>
    ''' Returns Nothing before any open. Returns the last chosen path otherwise, including after
    ''' CloseDB, since CloseDB does not clear it.
    ''' </summary>
    Public ReadOnly Property ResourceName() As String
        Get

            Return LocalResFile

        End Get
    End Property

    Public ReadOnly Property ResourceType() As ResType
        Get
            ' If either flag is set, the result is resError, so a closed or failed store never
            ' reports a backend.
            If mblnNotOpen = True Or mblnClassError = True Then
                Return ResType.resError

            Else
                If mblnIniFileFound Then
                    Return ResType.resIni
                Else
                    Return ResType.resRes
                End If
            End If

        End Get

    End Property

    ''' <summary>
    ''' Like GetResValue, the normal path falls into ErrCls, so this returns True or throws. In the
    ''' ini branch the API call creates a missing section or key, as AddResValue does. Unlike
    ''' AddResValue, nothing here is trimmed.
    ''' </summary>
    Public Function SetResValue( _
        ByVal vSectionName As String, _
        ByVal vSectionKey As String, _
        ByVal rKeyValue As String) _
        As Boolean

        '========================================================================
        '   saves the value for a key in a section
        '   if the section or key do not exist, this function will not save anything and return
        '   to use 'AddResValue', key and section will be automatically created
        '========================================================================

        Dim vRet As Integer
        Dim vRetVal As Boolean = False

        Err.Clear()
        If mblnNotOpen Then
            Throw New ApplicationException("Resource file not open yet.")
        End If

        If mblnClassError Then
            Throw New ApplicationException("Error occured when try to open resource file.")
        End If

        With Me
            On Error GoTo ErrCls

            If mblnIniFileFound Then
                vRet = WritePrivateProfileString(vSectionName, vSectionKey, rKeyValue, LocalResFile)
                vRetVal = (vRet <> 0)

            Else
                vRetVal = mdatResource.SetResValue(vSectionName, vSectionKey, rKeyValue)

            End If
        End With

ErrCls:

        If vRetVal Then
        Else

            If Err.Number = 0 Then
                Throw New ApplicationException("Invalid Section Name: " & vSectionName & ", or Key: " & vSectionKey & ". No value saved.")
            End If

            Throw New ApplicationException("Error accessing Resource file (" & LocalResFile & "). No value saved." & vbCrLf & vbCrLf & "Add. info. : " & Err.Description)

        End If

        SetResValue = vRetVal

        On Error GoTo 0

    End Function


    ''' <summary>
    ''' Cuts the text at the first null character. When none is found (IndexOf gives -1), or the
    ''' null is at position 0, the text is returned unchanged.
    ''' </summary>
    Private Function StringFromBuffer( _
        ByVal vBuffer As String) _
        As String

        Dim vPos As Integer = vBuffer.IndexOf(vbNullChar)

        If vPos > 0 Then
            StringFromBuffer = vBuffer.Substring(0, vPos - 1)
        Else
            StringFromBuffer = vBuffer
        End If
    End Function

End Class
