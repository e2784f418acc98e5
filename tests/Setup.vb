''' <summary>
''' The tests' own console.ini, sam.ini and provider keys, under the fresh HOME and Mono
''' registry that ./run test gives them.
''' </summary>
Module Setup
    Public ReadOnly Home As String = Environment.GetEnvironmentVariable("HOME")
    Public ReadOnly VirtualStore As String = Path.Combine(Home, ".local/share/VirtualStore/Windows")
    Public ReadOnly ExeFolder As String = Path.Combine(Home, "exe")
    Public Const SamIni As String = "[database]" & vbLf & "server = localhost" & vbLf & "database=evlavel" & vbLf &
                                    "[case]" & vbLf & "DocumentNamingMethod=2" & vbLf

    ''' <summary>
    ''' Removes every console.ini location, sam.ini and provider key that a test may have made.
    ''' </summary>
    Sub Reset()
        For Each sFolder In {".local", "Windows", ".config", "exe"}
            If Directory.Exists(Path.Combine(Home, sFolder)) Then Directory.Delete(Path.Combine(Home, sFolder), True)
        Next
        For Each sKey In {"SQLNCLI11", "SQLOLEDB"}
            Registry.ClassesRoot.DeleteSubKey(sKey, False)
        Next
    End Sub

    Sub WriteFile(sPath As String, sText As String)
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        File.WriteAllText(sPath, sText)
    End Sub

    ''' <summary>
    ''' console.ini in VirtualStore with ExePath at ExeFolder, and sam.ini there.
    ''' </summary>
    Sub WriteInis(sSamIni As String, Optional sLogon As String = "jdoe")
        WriteFile(Path.Combine(VirtualStore, "console.ini"),
                  "[console]" & vbLf & "ExePath=" & ExeFolder & vbLf & "CurrentLogon=" & sLogon & vbLf)
        WriteFile(Path.Combine(ExeFolder, "sam.ini"), sSamIni)
    End Sub

    Sub Register(sKey As String)
        Registry.ClassesRoot.CreateSubKey(sKey).Close()
    End Sub
End Module
