''' <summary>
''' Finding console.ini and sam.ini and reading the settings, through KHData.
''' </summary>
Public Class KHDataTests
    ''' <summary>
    ''' Reset runs before each test so that files and keys left by another test cannot change which
    ''' console.ini is found.
    ''' </summary>
    Sub New()
        Reset()
    End Sub

    <Fact>
    Sub NoConsoleIniAnywhereGivesCode3()
        Dim oData As New GalvoNix.KHData
        Assert.Equal(3, oData.KHErrorCode())
        Assert.Equal("No console found on system. No other errors.", oData.KHError())
        Assert.Equal("", oData.EvlavelConsole())
        ' Reading EvlavelConsole with nothing found leaves the error code at 3.
        Assert.Equal(3, oData.KHErrorCode())
    End Sub

    <Fact>
    Sub EvlavelConsoleTakesVirtualStoreFirstAndFallsBackToItsSubfolders()
        ' The subfolder's console.ini wins over the one under Home/Windows, and a console.ini
        ' directly in VirtualStore wins over both; backslashes are swapped so the result compares
        ' with Path.Combine.
        WriteFile(Path.Combine(Home, "Windows", "console.ini"), "")
        WriteFile(Path.Combine(VirtualStore, "sub", "console.ini"), "")
        Assert.Equal(Path.Combine(VirtualStore, "sub", "console.ini"),
                     New GalvoNix.KHData().EvlavelConsole().Replace("\", "/"))
        WriteFile(Path.Combine(VirtualStore, "console.ini"), "")
        Assert.Equal(Path.Combine(VirtualStore, "console.ini"),
                     New GalvoNix.KHData().EvlavelConsole().Replace("\", "/"))
    End Sub

    <Fact>
    Sub NewReadsSamIniAndBuildsTheConnectionStringOnceAProviderIsRegistered()
        ' Without a provider key, the code is 5, yet the settings are still read; "server =
        ' localhost" is read as localhost despite the spaces.
        WriteInis(SamIni)
        Dim oData As New GalvoNix.KHData
        Assert.Equal(5, oData.KHErrorCode())
        Assert.Equal("localhost", oData.EvlavelServer())
        Assert.Equal("evlavel", oData.GalvoNixbase())
        Assert.Equal("2", oData.DocumentNamingMethod())
        Assert.Equal("", oData.EvlavelProvider())
        Register("SQLNCLI11")
        oData = New GalvoNix.KHData
        Assert.Equal(0, oData.KHErrorCode())
        Assert.Equal("SQLNCLI11", oData.EvlavelProvider())
    End Sub

    <Fact>
    Sub NewStopsWithCode4WithoutServerAndCode2WithoutSamIni()
        ' A sam.ini without a server gives code 4, and deleting sam.ini gives code 2.
        WriteInis("[database]" & vbLf & "database=evlavel" & vbLf)
        Assert.Equal(4, New GalvoNix.KHData().KHErrorCode())
        File.Delete(Path.Combine(ExeFolder, "sam.ini"))
        Assert.Equal(2, New GalvoNix.KHData().KHErrorCode())
    End Sub

    <Fact>
    Sub EvlavelExePathIsTheExePathInConsoleIni()
        WriteInis(SamIni)
        Assert.Equal(ExeFolder, New GalvoNix.KHData().EvlavelExePath())
    End Sub

    <Fact>
    Sub CurrentLogonIsReadAfreshOnEachCall()
        WriteInis(SamIni)
        Dim oData As New GalvoNix.KHData
        Assert.Equal("jdoe", oData.CurrentLogon())
        ' console.ini is rewritten after construction, so the new logon proves that CurrentLogon
        ' reads the file on each call.
        WriteInis(SamIni, "asmith")
        Assert.Equal("asmith", oData.CurrentLogon())
    End Sub
End Class
