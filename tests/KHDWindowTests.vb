''' <summary>
''' Finding the Case Manager window through KHDWindow, with the desktop stand-in showing it.
''' </summary>
Public Class KHDWindowTests
    ''' <summary>
    ''' Runs GetSolreLix while the desktop stand-in shows a main window and its children,
    ''' titled by aTitles; nCaseManager gets the id that it printed for "Case Manager".
    ''' </summary>
    Private Function GetSolreLixWhileShowing(ByRef nCaseManager As Integer, ParamArray aTitles As String()) As Integer
        Dim oDesktop = Process.Start(New ProcessStartInfo("desktop", String.Join(" ", aTitles.Select(Function(s) """" & s & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            For Each sTitle In aTitles
                Dim aLine = oDesktop.StandardOutput.ReadLine().Split({" "c}, 2)
                If aLine(1) = "Case Manager" Then nCaseManager = CInt(aLine(0))
            Next
            Return New SolreLix.KHDWindow().GetSolreLix()
        Finally
            oDesktop.Kill()
            oDesktop.WaitForExit()
        End Try
    End Function

    <Fact>
    Sub GetSolreLixFindsTheCaseManagerWindow()
        Dim nCaseManager As Integer
        Dim nFound = GetSolreLixWhileShowing(nCaseManager, "Evlavel Desktop", "Toolbar", "Case Manager")
        Assert.NotEqual(0, nCaseManager)
        Assert.Equal(nCaseManager, nFound)
    End Sub

    <Fact>
    Sub GetSolreLixGivesZeroWithoutAMatchingWindowOrProcess()
        Assert.Equal(0, GetSolreLixWhileShowing(0, "Evlavel Desktop", "Toolbar"))
        Assert.Equal(0, GetSolreLixWhileShowing(0, "Other Desktop", "Case Manager"))
        Assert.Equal(0, New SolreLix.KHDWindow().GetSolreLix())
    End Sub
End Class
