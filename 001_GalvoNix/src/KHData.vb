Option Explicit On
Imports Microsoft.Win32
Imports System.Windows.Forms
''' <summary>
''' Name:       GalvoNix.DLL (for .NET)
'''
''' All code written in Visual Basic
''' For use only on machines with Local SQL Server installation, that is,
''' where the Evlavel Console/Server installs SQL Server Express as default,
''' and where the Console and sam.ini are on the same computer
''' </summary>

''' <summary>
''' Locates console.ini and sam.ini, builds the connection string, and then keeps one open
''' connection, one result table and one current row at a time.
''' </summary>
Public Class KHData
    'Windows API
    Declare Ansi Function GetPrivateProfileString Lib "kernel32" _
                Alias "GetPrivateProfileStringA" _
                (ByVal lpSectionName As String, _
                 ByVal lpKeyName As String, _
                 ByVal lpDefault As String, _
                 ByVal lpReturnedString As String, _
                 ByVal nSize As Integer, _
                 ByVal lpFileName As String) As Integer
    Private msEvlavelConsole As String
    Private msExePath As String
    Private msEvlavelSAMIni As String
    Private msEvlavelServer As String
    Private msGalvoNixbase As String
    Private msDocumentNamingMethod As String
    Private msConnectionString As String
    Private msProvider As String
    Private msApplicationName As String
    ''' <summary>
    ''' Codes run 1 to 8 in this order and reach callers as integers through KHErrorCode, so
    ''' reordering changes their values.
    ''' </summary>
    Private Enum KHErrorCodes
        NoSamOnExePath = 1
        NoSamOnConsoleExePath
        NoConsole
        NoConnectionInfo
        UnableToBuildConnectionString
        ConnectionFailure
        DataError
        CommandFailure
    End Enum
    Private msError As String
    Private mnErrorCode As Integer

    Private moConn As OleDb.OleDbConnection

    Private moTable As DataTable
    Private moRow As DataRow
    ''' <summary>
    ''' Zero-based index of the current row in moTable.
    ''' </summary>
    Private mnTableRowIndex As Integer

    Public Sub ApplicationName(ByVal sName As String)
        'Must call before ConnectionIsOpen the first time
        CloseConnection()

        If String.IsNullOrEmpty(msConnectionString) Then
            msConnectionString = ""
        End If
        'If it's blank, try to set it from Evlavel's connection info
        If msConnectionString = "" Then
            ' GetEvlavelConnectionString rewrites the whole string, so it has to run before
            ' the name is appended; running it afterwards would drop the name.
            GetEvlavelConnectionString()
        End If

        'Try to replace application name with passed name
        Dim nPos As Integer, sCutString As String
        Try
            ' Keeps everything up to and including the semicolon before an existing
            ' Application Name, then appends the new name, so repeat calls replace the name
            ' rather than stack it. Example: "Provider=P;Server=S;Application Name=Old;"
            ' becomes "Provider=P;Server=S;Application Name=New;". With no match the name is
            ' appended to the whole string, which relies on that string already ending in ";".
            ' A match at position 0 is treated as no match.
            nPos = msConnectionString.LastIndexOf(";Application Name=")
            If nPos > 0 Then
                sCutString = msConnectionString.Substring(0, nPos + 1)
            Else
                sCutString = msConnectionString
            End If
        Catch ex As Exception
            sCutString = msConnectionString
        End Try
        sCutString = sCutString & "Application Name=" & sName & ";"
        msConnectionString = sCutString

    End Sub

    ''' <summary>
    ''' Returns 0 after a success and -1 only if SetKHError itself failed.
    ''' </summary>
    Public Function KHErrorCode() As Integer
        Return mnErrorCode
    End Function
    Public Function KHError() As String
        If String.IsNullOrEmpty(msError) Then
            Return ""
        End If
        Return msError
    End Function
    Private Sub ClearKHError()
        mnErrorCode = 0
        msError = ""
    End Sub
    ''' <summary>
    ''' Presets -1 and a fixed message so that a failure inside the Try never leaves the code at
    ''' 0. Each step calls this before it runs and ClearKHError after it succeeds, so an early
    ''' Return leaves the failing step's code. Catch blocks append the exception text to that
    ''' step's message.
    ''' </summary>
    Private Sub SetKHError(ByVal nCode As KHErrorCodes, ByVal sDesc As String)
        mnErrorCode = -1
        msError = "Cannot set error information"
        Try
            If String.IsNullOrEmpty(sDesc) Then
                msError = ""
            Else
                msError = sDesc
            End If
            mnErrorCode = nCode
        Catch ex As Exception
            'Do nothing
        End Try
    End Sub

    Public Function ConnectionIsOpen() As Boolean
        If moConn Is Nothing Then
            Return False
        End If
        'if state of moConn = open then return true
        If moConn.State = ConnectionState.Open Then
            Return True
        End If
        Return False
    End Function
    Public Function EvlavelProvider() As String
        If String.IsNullOrEmpty(msProvider) Then
            Return ""
        Else
            Return msProvider
        End If
    End Function
    ''' <summary>
    ''' Reading this clears the error code and text, so read KHErrorCode and KHError first.
    ''' EvlavelProvider and CurrentLogon leave the error alone.
    ''' </summary>
    Public Function EvlavelServer() As String
        ClearKHError()
        If String.IsNullOrEmpty(msEvlavelServer) Then
            Return ""
        Else
            Return msEvlavelServer
        End If
    End Function
    ''' <summary>
    ''' Clears the last error, as EvlavelServer does.
    ''' </summary>
    Public Function GalvoNixbase() As String
        ClearKHError()
        If String.IsNullOrEmpty(msGalvoNixbase) Then
            Return ""
        Else
            Return msGalvoNixbase
        End If
    End Function
    ''' <summary>
    ''' Clears the last error, as EvlavelServer does.
    ''' </summary>
    Public Function DocumentNamingMethod() As String
        ClearKHError()
        If String.IsNullOrEmpty(msDocumentNamingMethod) Then
            Return ""
        Else
            Return msDocumentNamingMethod
        End If
    End Function
    ''' <summary>
    ''' Reads console.ini on every call instead of caching, so a logon change made during the
    ''' session shows up. Returns "" when no console.ini was located.
    ''' </summary>
    Public Function CurrentLogon() As String
        'Console location
        If String.IsNullOrEmpty(msEvlavelConsole) Then Return ""
        If msEvlavelConsole = "" Then Return ""

        'Read of console.ini
        Dim lBufferLen, lResult As Integer
        Dim sSection, sKey, sBuffer As String

        sBuffer = Space(256)
        lBufferLen = 256
        sSection = "console"
        sKey = "CurrentLogon"
        ' Fills the 256-space buffer and returns the number of characters copied, not counting
        ' the terminating null, so Left keeps only the value. A missing key or file returns 0,
        ' which gives "". A value longer than 255 characters comes back truncated.
        lResult = GetPrivateProfileString(sSection, sKey, "", _
                                          sBuffer, lBufferLen, msEvlavelConsole)

        sBuffer = Left(sBuffer, lResult)
        If String.IsNullOrEmpty(sBuffer) Then
            sBuffer = ""
        End If

        Return sBuffer
    End Function

    ''' <summary>
    ''' Returns the folder holding sam.ini, or the cached msExePath once it is set. The startup
    ''' folder is tried first, then the ExePath value in console.ini. On failure the code stays
    ''' NoSamOnExePath or NoSamOnConsoleExePath.
    ''' </summary>
    Public Function EvlavelExePath() As String
        ClearKHError()

        'Two ways: read from console .ini and from most logical guess
        Dim sBase As String
        Dim sTest As String
        Dim sResult As String

        If String.IsNullOrEmpty(msExePath) Then
            sResult = ""
        Else
            sResult = msExePath
        End If
        If sResult <> "" Then Return sResult

        'Method 1: Read from Application Path
        SetKHError(KHErrorCodes.NoSamOnExePath, "Failed to retrieve sam.ini from Exe Path")
        sResult = ""
        If sResult = "" Then
            Try
                sTest = Application.StartupPath
                If String.IsNullOrEmpty(sTest) Then
                    sTest = ""
                End If
                If sTest <> "" Then
                    sBase = sTest
                    If Right(sBase, 1) <> "\" Then
                        sBase = sBase & "\"
                    End If
                    If System.IO.File.Exists(sBase & "sam.ini") Then
                        ' Returns the folder as found, without the added backslash, so callers
                        ' append their own separator, as the constructor does.
                        sResult = sTest
                    End If
                End If
            Catch ex As Exception
                msError = msError & vbCrLf & ex.ToString
                msError = msError & " - " & ex.Message
            End Try
        End If

        'Method 2: Console 
        If sResult = "" Then
            SetKHError(KHErrorCodes.NoSamOnConsoleExePath, "Failed to retrieve sam.ini from Console Exe Path")
            Try
                If String.IsNullOrEmpty(msEvlavelConsole) Then
                    msEvlavelConsole = EvlavelConsole()
                End If
                If Not String.IsNullOrEmpty(msEvlavelConsole) Then
                    Dim sBuffer As String
                    Dim lBufferLen, lResult1 As Integer
                    Dim sSection, sKey As String
                    sBuffer = Space(256)
                    lBufferLen = 256
                    sSection = "console"
                    sKey = "ExePath"
                    lResult1 = GetPrivateProfileString(sSection, sKey, "", _
                                                      sBuffer, lBufferLen, msEvlavelConsole)
                    sBuffer = Left(sBuffer, lResult1)
                    If String.IsNullOrEmpty(sBuffer) Then
                        sBuffer = ""
                    End If
                    If sBuffer <> "" Then
                        sBase = sBuffer
                        If Right(sBase, 1) <> "\" Then
                            sBase = sBase & "\"
                        End If
                        If System.IO.File.Exists(sBase & "sam.ini") Then
                            sResult = sBuffer
                        End If
                    End If
                End If
            Catch ex As Exception
                msError = msError & vbCrLf & ex.ToString
                msError = msError & " - " & ex.Message
            End Try
        End If

        'Consider not storing it. This calling method should store
        'In case console ini or sam.ini is change after execution
        'by user

        If sResult <> "" Then
            ClearKHError()
        End If

        Return sResult

    End Function
    ''' <summary>
    ''' Returns the full path of the first console.ini found, or the cached path once
    ''' msEvlavelConsole is set. The search order is LocalAppData\VirtualStore\Windows,
    ''' UserProfile\Windows, the Windows folder, AppData roaming\Evlavel, then
    ''' LocalAppData\Microsoft\Windows. The first hit wins. Any exception while resolving or
    ''' searching a folder returns "" at once, and the remaining folders are not tried.
    ''' </summary>
    Public Function EvlavelConsole() As String
        ClearKHError()

        'Standard location is the AppDataLocal folder under "Windows" folder
        Dim aPaths(), sAppDataLocal, sTempSearch, sResults, sUserProfile, sWindows As String
        Dim sAppDataRoaming As String

        'Cache if set previously
        If String.IsNullOrEmpty(msEvlavelConsole) Then
            sResults = ""
        Else
            sResults = msEvlavelConsole
        End If
        If sResults <> "" Then Return sResults

        'Pick a path
        SetKHError(KHErrorCodes.NoConsole, "Error locating Local App Data")
        Try
            sAppDataLocal = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Catch ex As Exception
            msError = msError & vbCrLf & ex.ToString
            msError = msError & " - " & ex.Message
            Return ""
        End Try

        'Path specification
        sTempSearch = sAppDataLocal
        ' An empty folder path leaves sTempSearch empty. Directory.Exists then returns False,
        ' so this location is skipped.
        If sTempSearch <> "" Then
            If Right(sTempSearch, 1) <> "\" Then sTempSearch = sTempSearch & "\"
            sTempSearch = sTempSearch & "VirtualStore\Windows"
        End If

        'Search
        SetKHError(KHErrorCodes.NoConsole, "Error searching Local App Data")
        Try
            If System.IO.Directory.Exists(sTempSearch) Then
                ' Only the first two locations fall back to a recursive search when the top
                ' folder has none. In that case aPaths(0) is whichever match the file system
                ' lists first.
                aPaths = System.IO.Directory.GetFiles(sTempSearch, _
                                              "console.ini", _
                                              System.IO.SearchOption.TopDirectoryOnly)
                If aPaths.Count = 0 Then
                    aPaths = System.IO.Directory.GetFiles(sTempSearch, _
                                                  "console.ini", _
                                                  System.IO.SearchOption.AllDirectories)
                End If
                If aPaths.Count > 0 Then
                    sResults = aPaths(0)
                End If
            End If
        Catch ex As Exception
            msError = msError & vbCrLf & ex.ToString
            msError = msError & " - " & ex.Message
            Return ""
        End Try

        'local app data folder method found no console.ini
        'Try User Profile folder, then Windows folder, then
        'App Data folder then Microsoft\Windows folder
        If sResults = "" Then
            'Pick a path
            SetKHError(KHErrorCodes.NoConsole, "Error locating UserProfile folder")
            Try
                sUserProfile = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            Catch ex As Exception
                msError = msError & vbCrLf & ex.ToString
                msError = msError & " - " & ex.Message
                Return ""
            End Try

            'Path specification
            sTempSearch = sUserProfile
            If sTempSearch <> "" Then
                If Right(sTempSearch, 1) <> "\" Then sTempSearch = sTempSearch & "\"
                sTempSearch = sTempSearch & "Windows"
            End If

            'Search
            SetKHError(KHErrorCodes.NoConsole, "Error searching UserProfile folder")
            Try
                If System.IO.Directory.Exists(sTempSearch) Then
                    aPaths = System.IO.Directory.GetFiles(sTempSearch, _
                                                  "console.ini", _
                                                  System.IO.SearchOption.TopDirectoryOnly)
                    If aPaths.Count = 0 Then
                        aPaths = System.IO.Directory.GetFiles(sTempSearch, _
                                                      "console.ini", _
                                                      System.IO.SearchOption.AllDirectories)
                    End If
                    If aPaths.Count > 0 Then
                        sResults = aPaths(0)
                    End If
                End If
            Catch ex As Exception
                msError = msError & vbCrLf & ex.ToString
                msError = msError & " - " & ex.Message
                Return ""
            End Try
        End If

        If sResults = "" Then
            'Try Windows path
            'Pick a path
            SetKHError(KHErrorCodes.NoConsole, "Error locating Windows folder")
            Try
                sWindows = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
            Catch ex As Exception
                msError = msError & vbCrLf & ex.ToString
                msError = msError & " - " & ex.Message
                Return ""
            End Try
            'Path specification
            sTempSearch = sWindows 'Do not add a folder, just search root folder for a console.ini file

            'Search
            SetKHError(KHErrorCodes.NoConsole, "Error searching Windows folder")
            Try
                If System.IO.Directory.Exists(sTempSearch) Then
                    aPaths = System.IO.Directory.GetFiles(sTempSearch, _
                                                  "console.ini", _
                                                  System.IO.SearchOption.TopDirectoryOnly)
                    If aPaths.Count > 0 Then
                        sResults = aPaths(0)
                    End If
                End If
            Catch ex As Exception
                msError = msError & vbCrLf & ex.ToString
                msError = msError & " - " & ex.Message
                Return ""
            End Try
        End If

        If sResults = "" Then
            'Pick a path
            SetKHError(KHErrorCodes.NoConsole, "Error locating AppData roaming folder")
            Try
                sAppDataRoaming = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Catch ex As Exception
                msError = msError & vbCrLf & ex.ToString
                msError = msError & " - " & ex.Message
                Return ""
            End Try
            'Path specification
            sTempSearch = sAppDataRoaming
            If sTempSearch <> "" Then
                If Right(sTempSearch, 1) <> "\" Then sTempSearch = sTempSearch & "\"
                sTempSearch = sTempSearch & "Evlavel"
            End If

            'Search
            SetKHError(KHErrorCodes.NoConsole, "Error searching AppData roaming folder")
            Try
                If System.IO.Directory.Exists(sTempSearch) Then
                    aPaths = System.IO.Directory.GetFiles(sTempSearch, _
                                                  "console.ini", _
                                                  System.IO.SearchOption.TopDirectoryOnly)
                    If aPaths.Count > 0 Then
                        sResults = aPaths(0)
                    End If
                End If
            Catch ex As Exception
                msError = msError & vbCrLf & ex.ToString
                msError = msError & " - " & ex.Message
                Return ""
            End Try
        End If

        If sResults = "" Then
            'Try local App Data configuration
            sTempSearch = sAppDataLocal
            If sTempSearch <> "" Then
                If Right(sTempSearch, 1) <> "\" Then sTempSearch = sTempSearch & "\"
                sTempSearch = sTempSearch & "Microsoft\Windows"
            End If

            'Search
            SetKHError(KHErrorCodes.NoConsole, "Error searching Local App Data ""Microsoft\Windows"" folder")
            Try
                If System.IO.Directory.Exists(sTempSearch) Then
                    aPaths = System.IO.Directory.GetFiles(sTempSearch, _
                                                  "console.ini", _
                                                  System.IO.SearchOption.TopDirectoryOnly)
                    If aPaths.Count > 0 Then
                        sResults = aPaths(0)
                    End If
                End If
            Catch ex As Exception
                msError = msError & vbCrLf & ex.ToString
                msError = msError & " - " & ex.Message
                Return ""
            End Try
        End If

        If sResults = "" Then
            ' Only this path sets NoConsole without exception text, so the message shows that
            ' every location was searched cleanly.
            SetKHError(KHErrorCodes.NoConsole, "No console found on system. No other errors.")
        Else
            ClearKHError()
            'Do not store this value as it is apt to change in a long session
        End If

        Return sResults
    End Function

    Public Sub New()
        ClearKHError()
        msError = ""

        ' Each step exits when the previous step left a nonzero error code. A missing
        ' console.ini therefore ends construction before sam.ini is looked for, even a sam.ini
        ' beside the executable. After an early exit the settings fields stay Nothing, and the
        ' getters return "" for them.
        msEvlavelConsole = EvlavelConsole()
        If mnErrorCode <> 0 Then
            Exit Sub
        End If
        If String.IsNullOrEmpty(msEvlavelConsole) Then
            msEvlavelConsole = ""
            mnErrorCode = KHErrorCodes.NoConsole
            msError = "Cannot locate Console"
        End If

        msExePath = EvlavelExePath()
        If mnErrorCode <> 0 Then
            Exit Sub
        End If
        If String.IsNullOrEmpty(msExePath) Then
            msExePath = ""
        End If
        If msExePath = "" Then
            msEvlavelSAMIni = ""
        Else
            msEvlavelSAMIni = msExePath
            If Right(msEvlavelSAMIni, 1) <> "\" Then
                msEvlavelSAMIni = msEvlavelSAMIni & "\"
            End If
            msEvlavelSAMIni = msEvlavelSAMIni & "sam.ini"
            If Not System.IO.File.Exists(msEvlavelSAMIni) Then
                msEvlavelSAMIni = ""
            End If
        End If

        If msEvlavelSAMIni = "" Then
            msEvlavelServer = ""
            msGalvoNixbase = ""
            msDocumentNamingMethod = ""
            Exit Sub
        Else
            'Read of sam.ini
            Dim lBufferLen, lResult As Integer
            Dim sSection, sKey As String
            'Server Name
            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Server")
            Try
                msEvlavelServer = Space(256)
                lBufferLen = 256
                sSection = "database"
                sKey = "server"
                lResult = GetPrivateProfileString(sSection, sKey, "", _
                                                  msEvlavelServer, lBufferLen, msEvlavelSAMIni)
                msEvlavelServer = Left(msEvlavelServer, lResult)
            Catch ex As Exception
                msError = msError & vbCrLf & ex.ToString
                msError = msError & " - " & ex.Message
                msEvlavelServer = ""
                Exit Sub
            End Try
            ' An empty server or database ends construction with NoConnectionInfo and no
            ' connection string. An empty document naming method is accepted.
            If msEvlavelServer = "" Then
                msError = msError & "Read was not successful. No error returned."
                Exit Sub
            End If
            'Database Name
            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Database")
            Try
                msGalvoNixbase = Space(256)
                lBufferLen = 256
                sSection = "database"
                sKey = "database"
                lResult = GetPrivateProfileString(sSection, sKey, "", _
                                                  msGalvoNixbase, lBufferLen, msEvlavelSAMIni)
                msGalvoNixbase = Left(msGalvoNixbase, lResult)
            Catch ex As Exception
                msError = msError & vbCrLf & ex.ToString
                msError = msError & " - " & ex.Message
                msGalvoNixbase = ""
                Exit Sub
            End Try
            If msGalvoNixbase = "" Then
                msError = msError & "Read was not successful. No error returned."
                Exit Sub
            End If
            'Document Naming Method
            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Document Naming Method")
            Try
                lBufferLen = 256
                msDocumentNamingMethod = Space(256)
                sSection = "case"
                sKey = "documentnamingmethod"
                lResult = GetPrivateProfileString(sSection, sKey, "", _
                                                  msDocumentNamingMethod, lBufferLen, msEvlavelSAMIni)
                msDocumentNamingMethod = Left(msDocumentNamingMethod, lResult)
            Catch ex As Exception
                msError = msError & vbCrLf & ex.ToString
                msError = msError & " - " & ex.Message
                msDocumentNamingMethod = ""
                Exit Sub
            End Try

            If String.IsNullOrEmpty(msEvlavelServer) Then
                msEvlavelServer = ""
            End If
            If String.IsNullOrEmpty(msGalvoNixbase) Then
                msGalvoNixbase = ""
            End If
            If String.IsNullOrEmpty(msDocumentNamingMethod) Then
                msDocumentNamingMethod = ""
            End If

            ' Success clears the error left by the last read step. On failure
            ' UnableToBuildConnectionString remains.
            If GetEvlavelConnectionString() Then
                ClearKHError()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Probes HKEY_CLASSES_ROOT provider keys from newest to oldest and uses the first one
    ''' present. Only the key's presence is checked; no connection is attempted. Server and
    ''' database are inserted as read from sam.ini, and are empty if they were never read. When
    ''' no key exists it returns False and leaves msConnectionString unchanged.
    ''' </summary>
    Private Function GetEvlavelConnectionString() As Boolean
        'Use a preference scheme: SQL Native 12, SQL Native 11, SQLNative 10, SQLNative, SQLOLEDB

        Dim VBRegKey As RegistryKey = Nothing

        Try
            VBRegKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI12", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            VBRegKey = Nothing
        End Try

        If VBRegKey IsNot Nothing Then
            VBRegKey.Close()
            ClearKHError()
            'Note: msGalvoNixbase and Server are returned from sam.ini (console.ini refers to sam.ini)
            ' Useful for development on a machine that installs SQL Server Express for you.
            msConnectionString = "Provider=SQLNCLI12;Server=" & msEvlavelServer & ";" & _
                                "Database=" & msGalvoNixbase & ";Uid=evlavel;Pwd=<password>;"
            msProvider = "SQLNCLI12"
            Return True
        End If

        Try
            VBRegKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI11", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            VBRegKey = Nothing
        End Try

        If VBRegKey IsNot Nothing Then
            VBRegKey.Close()
            ClearKHError()
            'Note: msGalvoNixbase and Server are returned from sam.ini (console.ini refers to sam.ini)
            ' Useful for development on a machine that installs SQL Server Express for you.
            msConnectionString = "Provider=SQLNCLI11;Server=" & msEvlavelServer & ";" & _
                                "Database=" & msGalvoNixbase & ";Uid=evlavel;Pwd=<password>;"
            msProvider = "SQLNCLI11"
            Return True
        End If

        Try
            VBRegKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI10", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            VBRegKey = Nothing
        End Try

        If VBRegKey IsNot Nothing Then
            VBRegKey.Close()
            ClearKHError()
            'Note: msGalvoNixbase and Server are returned from sam.ini (console.ini refers to sam.ini)
            ' Useful for development on a machine that installs SQL Server Express for you.
            msConnectionString = "Provider=SQLNCLI10;Server=" & msEvlavelServer & ";" & _
                                "Database=" & msGalvoNixbase & ";Uid=evlavel;Pwd=<password>;"
            msProvider = "SQLNCLI10"
            Return True
        End If

        Try
            VBRegKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI9", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            VBRegKey = Nothing
        End Try

        ' The SQLNCLI9 key produces provider name SQLNCLI, the same string as the SQLNCLI key
        ' below.
        If VBRegKey IsNot Nothing Then
            VBRegKey.Close()
            ClearKHError()
            'Note: msGalvoNixbase and Server are returned from sam.ini (console.ini refers to sam.ini)
            ' Useful for development on a machine that installs SQL Server Express for you.
            msConnectionString = "Provider=SQLNCLI;Server=" & msEvlavelServer & ";" & _
                                "Database=" & msGalvoNixbase & ";Uid=evlavel;Pwd=<password>;"
            msProvider = "SQLNCLI"
            Return True
        End If

        Try
            VBRegKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            VBRegKey = Nothing
        End Try

        If VBRegKey IsNot Nothing Then
            VBRegKey.Close()
            ClearKHError()
            'Note: msGalvoNixbase and Server are returned from sam.ini (console.ini refers to sam.ini)
            ' Useful for development on a machine that installs SQL Server Express for you.
            msConnectionString = "Provider=SQLNCLI;Server=" & msEvlavelServer & ";" & _
                                "Database=" & msGalvoNixbase & ";Uid=evlavel;Pwd=<password>;"
            msProvider = "SQLNCLI"
            Return True
        End If

        Try
            VBRegKey = Registry.ClassesRoot.OpenSubKey("SQLOLEDB", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            VBRegKey = Nothing
        End Try

        ' SQLOLEDB uses the Data Source, Initial Catalog, User Id and Password keywords
        ' instead of Server, Database, Uid and Pwd.
        If VBRegKey IsNot Nothing Then
            VBRegKey.Close()
            ClearKHError()
            'Note: msGalvoNixbase and Server are returned from sam.ini (console.ini refers to sam.ini)
            ' Useful for development on a machine that installs SQL Server Express for you.
            msConnectionString = "Provider=SQLOLEDB;Data Source=" & msEvlavelServer & ";" & _
                                 "Initial Catalog=" & msGalvoNixbase & ";User Id=evlavel;Password=<password>;"
            msProvider = "SQLOLEDB"
            Return True
        End If

        'Need KH data error codes for this
        SetKHError(KHErrorCodes.UnableToBuildConnectionString, "Unable to build connection string")
        Return False

    End Function

    ''' <summary>
    ''' Returns the shared open connection, or opens a new one. A closed or broken moConn is
    ''' closed, disposed and replaced. Returns Nothing with ConnectionFailure when the string is
    ''' empty or Open throws. The connection stays open until CloseConnection, and GetSQLTable
    ''' and RunSQLCommand share it.
    ''' </summary>
    Private Function EvlavelConnection() As OleDb.OleDbConnection
        'msConnectionString is set during constructor(). If Evlavel is missing, then
        'the connection will fail, so don't bother to test it here or return the connection string

        'If already connected and we have a connection object, then return it!
        If Not moConn Is Nothing Then
            If moConn.State = ConnectionState.Open Then
                ClearKHError()
                Return moConn
            Else
                SetKHError(KHErrorCodes.ConnectionFailure, "Connection closed or broken")
                Try
                    moConn.Close()
                Catch ex As Exception
                    'Do nothing
                End Try
                Try
                    moConn.Dispose()
                Catch ex As Exception
                    'Do nothing
                End Try
                Try
                    moConn = Nothing
                Catch ex As Exception
                    'Do nothing
                End Try
            End If
        Else
            SetKHError(KHErrorCodes.ConnectionFailure, "Invalid connection string")
        End If

        'Connection string should have been initialized
        If msConnectionString = "" Then
            Return Nothing
        End If

        'Now, try to make a connection
        Dim bError As Boolean, oConn As OleDb.OleDbConnection
        oConn = Nothing
        bError = False

        'Try opening a DB connection
        Try
            ' The failure message names provider, server and database, but not the credentials
            ' in the string.
            SetKHError(KHErrorCodes.ConnectionFailure, "Connection failed: Provider=" & msProvider & _
                       ";Server=" & msEvlavelServer & ";Database=" & msGalvoNixbase)
            oConn = New OleDb.OleDbConnection
            oConn.ConnectionString = msConnectionString
            oConn.Open()
        Catch ex As Exception
            bError = True
        End Try

        If bError Then
            'The connection failed, try to shutdown...
            Try
                If Not oConn Is Nothing Then
                    If oConn.State = ConnectionState.Open Then
                        oConn.Close()
                    End If
                End If
            Catch ex As Exception
                'Do nothing
            End Try

            oConn = Nothing
        End If

        If oConn Is Nothing Then
            Return Nothing
        End If

        ClearKHError()
        'Leave this open, clean up on exit of DLL
        moConn = oConn

        Return oConn

    End Function

    ''' <summary>
    ''' Runs a query and keeps only the first result table, after disposing the previous one. On
    ''' success the current row is already row 0, so RowItemString works before ReadFirst.
    ''' Returns True for zero rows too, with no current row. On failure KHError holds the
    ''' exception text followed by the SQL.
    ''' </summary>
    Public Function GetSQLTable(strSQL As String) As Boolean
        'To build & fill DataTable Object
        'Flush supporting objects
        If Not moRow Is Nothing Then
            Try
                moRow = Nothing
            Catch ex As Exception
                'Do nothing
            End Try
        End If
        If Not moTable Is Nothing Then
            Try
                moTable.Dispose()
                moTable = Nothing
            Catch ex As Exception
                'Do nothing
            End Try
        End If
        mnTableRowIndex = 0

        Dim oConn As OleDb.OleDbConnection
        oConn = EvlavelConnection()	'Get an open & available cnxn
        If oConn Is Nothing Then
            Return False
        End If

        SetKHError(KHErrorCodes.DataError, "Unable to run query")
        Dim oDataAdapter As OleDb.OleDbDataAdapter, oDataSet As DataSet
        oDataAdapter = Nothing
        Try
            oDataAdapter = New OleDb.OleDbDataAdapter(strSQL, oConn)
            oDataSet = New DataSet
        Catch ex As Exception
            msError = msError & vbCrLf & ex.ToString
            msError = msError & " - " & ex.Message
            msError = msError & vbCrLf & vbCrLf & strSQL
            oDataAdapter = Nothing
            oDataSet = Nothing
            Return False
        End Try
        If oDataAdapter Is Nothing Then
            oDataSet = Nothing
            Return False
        End If

        SetKHError(KHErrorCodes.DataError, "Unable to retrieve data")
        Try
            ' AddWithKey also loads primary key information into the table schema.
            oDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            oDataAdapter.MissingMappingAction = MissingMappingAction.Passthrough
            oDataAdapter.Fill(oDataSet)
        Catch ex As Exception
            msError = msError & vbCrLf & ex.ToString
            msError = msError & " - " & ex.Message
            msError = msError & vbCrLf & vbCrLf & strSQL
            oDataSet = Nothing
            oDataAdapter.Dispose()
            oDataAdapter = Nothing
            Return False
        End Try
        oDataAdapter.Dispose()
        oDataAdapter = Nothing

        If oDataSet.Tables.Count = 0 Then
            SetKHError(KHErrorCodes.DataError, "No tables returned")
            oDataSet.Dispose()
            Return False
        End If

        ' Only Tables(0) is kept; any further result sets from the query are dropped.
        moTable = oDataSet.Tables(0)
        mnTableRowIndex = 0
        If moTable.Rows.Count > 0 Then
            Try
                moRow = moTable.Rows(0)
            Catch ex As Exception
                'Do nothing
            End Try
        End If
        oDataSet.Dispose()
        ClearKHError()
        Return True
    End Function

    ''' <summary>
    ''' Rewinds to row 0. With no rows it disposes the table and returns False, and every read
    ''' then fails until the next GetSQLTable.
    ''' </summary>
    Public Function ReadFirst() As Boolean
        moRow = Nothing	'Clear the row each time
        If moTable Is Nothing Then
            mnTableRowIndex = 0
            Return False
        End If
        Dim nCount As Integer
        nCount = 0
        Try
            nCount = moTable.Rows.Count
        Catch ex As Exception
            'Do nothing
        End Try

        If nCount = 0 Then
            Try
                moTable.Dispose()
                moTable = Nothing
                mnTableRowIndex = 0
            Catch ex As Exception
                'Do nothing
            End Try
            Return False
        End If

        mnTableRowIndex = 0	'zero-based row index pointer to current row but already read from DataTable
        moRow = moTable.Rows(mnTableRowIndex)
        Return True
    End Function
    ''' <summary>
    ''' Moving past the last row disposes the table, so ReadFirst cannot rewind a table that was
    ''' read to its end. Typical use is If ReadFirst() Then Do ... Loop While ReadNext().
    ''' </summary>
    Public Function ReadNext()
        moRow = Nothing	'Clear the row each time
        If moTable Is Nothing Then
            mnTableRowIndex = 0
            Return False
        End If
        Dim nCount As Integer
        nCount = 0
        Try
            nCount = moTable.Rows.Count
        Catch ex As Exception
            'Do nothing
        End Try

        mnTableRowIndex = mnTableRowIndex + 1 'Get next row
        If mnTableRowIndex >= nCount Then
            Try
                moTable.Dispose()
                moTable = Nothing
                mnTableRowIndex = 0
            Catch ex As Exception
                'Do nothing
            End Try
            Return False
        End If
        moRow = moTable.Rows(mnTableRowIndex)
        Return True
    End Function

    ''' <summary>
    ''' DBNull gives "". DateTime gives 17 digits as yyyyMMddHHmmssfff, so the strings sort in
    ''' time order. Other types use ToString. Any exception, such as an unknown column name,
    ''' falls through to the index path below.
    ''' </summary>
    Public Function RowItemString(ByVal sItemName As String)
        'Get the current column value
        If Not moRow Is Nothing Then
            Try
                Dim sTemp, sDataType As String
                Dim dTemp As Date

                sTemp = ""
                sDataType = moRow.Item(sItemName).GetType.ToString
                Select Case sDataType
                    Case "System.DBNull"
                        sTemp = ""
                    Case "System.DateTime"
                        dTemp = CDate(moRow.Item(sItemName))
                        sTemp = dTemp.ToString("yyyyMMddHHmmssfff")
                    Case Else
                        sTemp = moRow.Item(sItemName).ToString
                End Select
                Return sTemp
            Catch ex As Exception
                'Do nothing
            End Try
        End If
        'See if we have a table to work with...
        If moTable Is Nothing Then
            mnTableRowIndex = 0
            Return ""
        End If
        Dim nCount As Integer
        nCount = 0
        Try
            nCount = moTable.Rows.Count
        Catch ex As Exception
            'Do nothing
        End Try

        'Check that we have not read past the end of the table
        If mnTableRowIndex >= nCount Then
            Try
                moTable.Dispose()
                moTable = Nothing
                mnTableRowIndex = 0
            Catch ex As Exception
                'Do nothing
            End Try
            Return ""
        End If
        Dim sTemporary As String = ""
        Try
            'Extract string from column of indexed row
            sTemporary = moTable.Rows(mnTableRowIndex).Item(sItemName).ToString
        Catch ex As Exception
            'Do nothing
        End Try

        Return sTemporary
    End Function
    ''' <summary>
    ''' Runs ExecuteNonQuery on the shared connection and discards the affected row count. The
    ''' current table and row are left untouched, so a command can run between reads.
    ''' </summary>
    Public Function RunSQLCommand(strSQL As String) As Boolean
        Dim oConn As OleDb.OleDbConnection
        oConn = EvlavelConnection()	'Get an open cnxn
        If oConn Is Nothing Then
            Return False	'No cnxn open
        End If

        'Use a command object
        SetKHError(KHErrorCodes.CommandFailure, "Failed to create command object")
        Dim GdbCmd As OleDb.OleDbCommand
        Try
            GdbCmd = New OleDb.OleDbCommand(strSQL, oConn)
        Catch ex As Exception
            msError = msError & vbCrLf & ex.ToString
            msError = msError & " - " & ex.Message
            GdbCmd = Nothing
            Return False
        End Try

        SetKHError(KHErrorCodes.CommandFailure, "Failed to execute command")
        Try
            GdbCmd.ExecuteNonQuery()
        Catch ex As Exception
            msError = msError & vbCrLf & ex.ToString
            msError = msError & " - " & ex.Message
            GdbCmd.Dispose()
            GdbCmd = Nothing
            Return False
        End Try
        GdbCmd.Dispose()
        GdbCmd = Nothing

        ClearKHError()
        Return True

    End Function

    ''' <summary>
    ''' Disposes the table and the connection. The next query or command reopens through
    ''' EvlavelConnection, using msConnectionString as it stands then.
    ''' </summary>
    Public Sub CloseConnection()
        'Take down objects that may talk to databases
        moRow = Nothing
        If Not moTable Is Nothing Then
            Try
                moTable.Dispose()
            Catch ex As Exception
                'Do nothing
            End Try
            Try
                moTable = Nothing
            Catch ex As Exception
                'Do nothing
            End Try
        End If
        If Not moConn Is Nothing Then
            Try
                moConn.Close()
            Catch ex As Exception
                'Do nothing
            End Try
            Try
                moConn.Dispose()
            Catch ex As Exception
                'Do nothing
            End Try
            moConn = Nothing
        End If

    End Sub

End Class
