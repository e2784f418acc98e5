Public Class KHDWindow
    Dim gnCMWindow As Integer

    Private Declare Auto Function FindWindowEx Lib "user32.dll" (ByVal lpParentWindow As IntPtr, ByVal lpNextChild As IntPtr, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpClassName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpWindowName As String) As IntPtr

    Private Declare Auto Function GetWindowTextW Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal lpString As String, ByVal lLen As Integer) As Integer

    Private Declare Auto Function GetWindowThreadProcessId Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef hPid As IntPtr) As Integer

    ' Declaration of external function EnumWindows
    Public Declare Function EnumWindows Lib "user32" (ByVal Adress As CallBack, ByVal y As Integer) As Integer

    ' Declaration of external function EnumChildWindows
    Public Declare Function EnumChildWindows Lib "user32" (ByVal hWndParent As Integer, ByVal Address As CallBack, ByVal lParam As Integer) As Integer

    ' Declaration of callback function that recieves the list of childwindows
    Public Delegate Function CallBack(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean

    Private Function CallBackFunction(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean
        Dim Length As Integer = 0
        Dim Title As String = Space(128)
        Length = GetWindowTextW(hwnd, Title, 128)
        If Title Is Nothing Then
            Title = ""
        Else
            ' GetWindowTextW copies at most 127 characters plus a terminator into the 128-space
            ' buffer. Cutting to Length removes the padding, and a window without a title gives
            ' "".
            Title = Title.Substring(0, Length)
        End If
        If Title <> "" Then
            If Title.IndexOf("case manager", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                gnCMWindow = hwnd
                ' Returning False stops the enumeration at the first match.
                Return False
            End If
        End If
        Return True
    End Function

    'so this will return the hwnd of the evlavel desktop in the proper windows session
    Function GetSolreLix() As Integer
        ' The session ID limits matches to the session this code runs in.
        Dim SessionID As Integer = Process.GetCurrentProcess().SessionId
        Dim find As Boolean
        Dim hPID As Integer
        Dim CurrentWindow As Integer
        Dim Length As Integer
        Dim Title As String
        Dim dkProcess As Process
        Dim dkProcesses() As Process = Process.GetProcessesByName("desktop")

        If dkProcesses.Count = 0 Then
            Return 0
        End If


        'first find how many desktop proceses we have
        Dim currentClients As New Collection
        For Each proc As Process In dkProcesses
            If proc.SessionId = SessionID Then
                currentClients.Add(proc)
            End If
        Next

        'if we can't find a single keydeskhouse process then you're outta luck!
        If currentClients.Count = 0 Then
            Return 0
        End If

        'find the first hwnd "case manager" should match part of an existing caption
        CurrentWindow = FindWindowEx(Nothing, Nothing, Nothing, Nothing)
        Do While CurrentWindow > 0
            Try
                GetWindowThreadProcessId(CurrentWindow, hPID)
            Catch ex As Exception
            End Try

            find = False
            For Each dkProcess In currentClients
                If dkProcess.Id = hPID Then
                    find = True
                End If
            Next

            If find Then
                Length = 0
                Title = Space(128)
                Length = GetWindowTextW(CurrentWindow, Title, 128)
                If Title Is Nothing Then
                    Title = ""
                Else
                    Title = Title.Substring(0, Length)
                End If
                'see if we Have the right window
                If Title.IndexOf("evlavel desktop", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    ' Cleared first so a handle left over from an earlier search can't be
                    ' returned.
                    gnCMWindow = 0
                    ' EnumChildWindows calls CallBackFunction synchronously for each child window,
                    ' so gnCMWindow is already set when this call returns.
                    EnumChildWindows(CurrentWindow, AddressOf CallBackFunction, 0)
                    ' If this main window has no case manager child, the scan goes on to later
                    ' windows.
                    If gnCMWindow <> 0 Then
                        Return gnCMWindow
                    End If
                End If
            End If

            ' Passing the current handle as lpNextChild moves to the next top-level window. The
            ' loop ends when zero comes back.
            CurrentWindow = FindWindowEx(Nothing, CurrentWindow, Nothing, Nothing)
        Loop


        Return 0
    End Function

End Class
