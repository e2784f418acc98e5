''' <summary>
''' Queries and commands through KHData, on MariaDB standing in for SQL Server.
''' </summary>
Public Class KHDataSqlTests
    ''' <summary>
    ''' xUnit creates a new instance of this class for each test, so every test gets its own KHData
    ''' and a freshly rebuilt cases table.
    ''' </summary>
    Private ReadOnly oData As GalvoNix.KHData

    ''' <summary>
    ''' The files and provider key have to be in place before New, because the constructor reads
    ''' them: sam.ini names server localhost and database evlavel, and SQLNCLI11 is the provider
    ''' that gets picked.
    ''' </summary>
    Sub New()
        Reset()
        WriteInis(SamIni)
        Register("SQLNCLI11")
        oData = New GalvoNix.KHData
        Assert.True(oData.RunSQLCommand("DROP TABLE IF EXISTS cases"))
        Assert.True(oData.RunSQLCommand("CREATE TABLE cases (id INT PRIMARY KEY, name VARCHAR(20), opened DATETIME(3))"))
        ' Row 1 fills every column and row 2 leaves name and opened NULL, so the tests can check
        ' both filled and NULL values.
        Assert.True(oData.RunSQLCommand("INSERT INTO cases VALUES (1, 'Alpha', '2024-03-05 14:07:09.123'), (2, NULL, NULL)"))
    End Sub

    ''' <summary>
    ''' Reads the named columns of the current row as strings, in the order given, so they compare
    ''' directly against an expected array.
    ''' </summary>
    Private Function Row(ParamArray aColumns As String()) As String()
        Return aColumns.Select(Function(sColumn) CStr(oData.RowItemString(sColumn))).ToArray()
    End Function

    <Fact>
    Sub GetSQLTableReadsEachRowWithNullsAndDates()
        Assert.True(oData.GetSQLTable("SELECT id, name, opened FROM cases ORDER BY id"))
        Assert.True(oData.ReadFirst())
        ' The DATETIME(3) value 2024-03-05 14:07:09.123 is expected as the digits
        ' yyyyMMddHHmmssfff, which gives 20240305140709123.
        Assert.Equal({"1", "Alpha", "20240305140709123"}, Row("id", "name", "opened"))
        Assert.True(oData.ReadNext())
        ' NULL name and NULL opened both come back as empty strings.
        Assert.Equal({"2", "", ""}, Row("id", "name", "opened"))
        Assert.False(oData.ReadNext())
        ' A query that matches no rows still returns True; only ReadFirst reports that there are
        ' no rows.
        Assert.True(oData.GetSQLTable("SELECT id FROM cases WHERE id > 2"))
        Assert.False(oData.ReadFirst())
    End Sub

    <Fact>
    Sub RunSQLCommandChangesWhatALaterQueryReads()
        Assert.True(oData.RunSQLCommand("UPDATE cases SET name = 'Beta' WHERE id = 2"))
        Assert.True(oData.GetSQLTable("SELECT name FROM cases WHERE id = 2"))
        Assert.Equal("Beta", oData.RowItemString("name"))
    End Sub

    <Fact>
    Sub ApplicationNameClosesTheConnectionAndBuildsABlankString()
        Assert.True(oData.ConnectionIsOpen())
        oData.ApplicationName("Tests")
        Assert.False(oData.ConnectionIsOpen())
        Assert.True(oData.GetSQLTable("SELECT id FROM cases"))
        ' With SQLNCLI11 deleted before New, oBlank is built with no provider, and the key is
        ' registered again only afterwards; the passing query shows that ApplicationName alone
        ' rebuilds a usable connection string.
        Registry.ClassesRoot.DeleteSubKey("SQLNCLI11")
        Dim oBlank As New GalvoNix.KHData
        Register("SQLNCLI11")
        oBlank.ApplicationName("Tests")
        Assert.True(oBlank.GetSQLTable("SELECT id FROM cases"))
    End Sub

    <Fact>
    Sub ConnectionIsOpenUntilCloseConnectionAndAQueryReopensIt()
        Assert.True(oData.ConnectionIsOpen())
        oData.CloseConnection()
        Assert.False(oData.ConnectionIsOpen())
        Assert.True(oData.GetSQLTable("SELECT id FROM cases"))
        Assert.True(oData.ConnectionIsOpen())
    End Sub

    <Fact>
    Sub BadSqlGivesCode7ForAQueryAnd8ForACommand()
        Assert.False(oData.GetSQLTable("SELECT nothing FROM nowhere"))
        Assert.Equal(7, oData.KHErrorCode())
        ' The error text is expected to end with the SQL that failed.
        Assert.EndsWith("SELECT nothing FROM nowhere", oData.KHError())
        Assert.False(oData.RunSQLCommand("UPDATE nowhere SET nothing = 1"))
        Assert.Equal(8, oData.KHErrorCode())
    End Sub

    <Fact>
    Sub AMissingDatabaseGivesCode6()
        ' The database name is swapped but SQLNCLI11 stays registered, so construction succeeds
        ' and the failure, code 6, shows up only at the query.
        WriteInis(SamIni.Replace("evlavel", "nosuchdb"))
        Dim oMissing As New GalvoNix.KHData
        Assert.False(oMissing.GetSQLTable("SELECT 1"))
        Assert.Equal(6, oMissing.KHErrorCode())
    End Sub

    <Fact>
    Sub SQLNCLI11ComesBeforeSQLOLEDBAndSQLOLEDBAloneStillQueries()
        Register("SQLOLEDB")
        Assert.Equal("SQLNCLI11", New GalvoNix.KHData().EvlavelProvider())
        Registry.ClassesRoot.DeleteSubKey("SQLNCLI11")
        Dim oOleDb As New GalvoNix.KHData
        Assert.Equal("SQLOLEDB", oOleDb.EvlavelProvider())
        Assert.True(oOleDb.GetSQLTable("SELECT name FROM cases WHERE id = 1"))
        Assert.Equal("Alpha", oOleDb.RowItemString("name"))
    End Sub
End Class
