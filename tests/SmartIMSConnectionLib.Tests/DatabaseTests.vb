Imports SmartAccLibrary.SmartAcc

''' <summary>Runs the library's SQL on a new SQLite database in a folder of its own.</summary>
Public Class DatabaseTests

    ''' <summary>
    ''' Each test instance gets a new folder under the temp path, so its SQLite files never clash
    ''' with those of another test.
    ''' </summary>
    Private ReadOnly FFolder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    Public Sub New()
        Directory.CreateDirectory(FFolder)
        ' This points the shared SQL client at main.db in this folder, so every SmartCommand in
        ' the test runs there until InitSmartSQLInstance moves it.
        SmartSQLClient.ReInitInstance(DataSource("main.db"))
    End Sub

    Private Function DataSource(aFileName As String) As String
        Return "Data Source=" & Path.Combine(FFolder, aFileName)
    End Function

    Private Shared Function Query(aSQL As String) As DataTable
        Dim err As New SmartAccErrMsgList
        ' Errors are collected in err rather than thrown, so asserting err is empty makes any SQL
        ' failure fail the test.
        Query = New SmartCommand(aSQL).ExecuteDataTable(err)
        Assert.Empty(err)
    End Function

    Private Shared Sub Execute(ParamArray aSQL As String())
        Dim err As New SmartAccErrMsgList
        For Each statement In aSQL
            ' Every statement runs even if an earlier one failed; the errors pile up in err and
            ' are checked once at the end.
            Call New SmartCommand(statement).ExecuteNonQueryCommand(err)
        Next
        Assert.Empty(err)
    End Sub

    ''' <summary>
    ''' The arguments alternate between name and sequence number, so ("Main", 2, "Backup", 2) gives
    ''' two rows; an odd count throws on aRows(i + 1).
    ''' </summary>
    Private Sub WriteConnections(ParamArray aRows As Object())
        Dim ds As New DataSet
        Dim dt = ds.Tables.Add("AcServerConnection")
        dt.Columns.Add("AcServerConnectionName", GetType(String))
        dt.Columns.Add("AcServerSequenceNo", GetType(Integer))
        For i As Integer = 0 To aRows.Length - 1 Step 2
            dt.Rows.Add(aRows(i), aRows(i + 1))
        Next
        ' Writing the schema keeps the Integer column type, so the sequence numbers read back as
        ' numbers and sort as numbers, not as text.
        ds.WriteXml(Path.Combine(FFolder, "embedded.xml"), XmlWriteMode.WriteSchema)
    End Sub

    <Fact>
    Public Sub ServerConnectionsComeInSequenceThenNameOrderFromTheFileAsItIsNow()
        WriteConnections("Branch", 10, "Main", 2, "Backup", 2)
        SmartClientEmbeddedDB.Instance().DatasetFile = Path.Combine(FFolder, "embedded.xml")
        Dim rows = SmartIMSSocket.Instance().GetServerConnectionList()
        ' Rows sort by sequence number, then by name: Backup and Main share 2 and sort by name,
        ' and Branch, at 10, comes last.
        Assert.Equal({"Backup", "Main", "Branch"}, rows.Select(Function(r) r("AcServerConnectionName").ToString))

        ' DatasetFile is not set again, yet the next call sees only the new row, so the file is
        ' read again on each call.
        WriteConnections("Only", 1)
        Assert.Equal("Only", SmartIMSSocket.Instance().GetServerConnectionList().Single()("AcServerConnectionName"))
    End Sub

    <Fact>
    Public Sub SmartSQLInstanceMovesToTheNewestDatabaseOfTheLocationsCompany()
        ' Before the tables exist, the lookup fails with SQLite's "no such table" error.
        Assert.Contains("no such table", Assert.ThrowsAny(Of Exception)(Sub() SmartIMSSocket.Instance().InitSmartSQLInstance("KL")).Message)
        Execute("CREATE TABLE AcLocation (AcLocationID nvarchar(20), AcCompanyID nvarchar(20))",
                "CREATE TABLE AcClientSocketSQL (AcCompanyID nvarchar(20), LocalConnectionString nvarchar(200), EditDate datetime)",
                "INSERT INTO AcLocation VALUES ('KL', 'C1'), ('PG', 'C2')",
                String.Format("INSERT INTO AcClientSocketSQL VALUES ('C1', '{0}', '2020-01-01'), ('C1', '{1}', '2024-01-01'), ('C2', '{2}', '2025-01-01')",
                              DataSource("old.db"), DataSource("new.db"), DataSource("other.db")))
        ' A location with no matching row makes the call throw IndexOutOfRangeException, and the
        ' SQL client stays where it was.
        Assert.Throws(Of IndexOutOfRangeException)(Sub() SmartIMSSocket.Instance().InitSmartSQLInstance("NoSuchLocation"))

        ' KL belongs to C1, which has two rows; the 2024 EditDate is newer than 2020, so new.db is
        ' chosen, and C2's other.db is ignored.
        SmartIMSSocket.Instance().InitSmartSQLInstance("KL")
        ' Creating a table forces SQLite to write a file, which proves that the SQL now goes to
        ' new.db and never touched old.db.
        Execute("CREATE TABLE Marker (Name nvarchar(10))")
        Assert.True(File.Exists(Path.Combine(FFolder, "new.db")))
        Assert.False(File.Exists(Path.Combine(FFolder, "old.db")))
    End Sub

    <Fact>
    Public Sub SmartUpdaterTableIsCreatedOnceWithItsDefaultsAndKey()
        SmartUpdaterInfo.CreateSmartUpdaterTableToDB()
        Execute("INSERT INTO AcSmartUpdater (ProductName, ProductVersion, ProductBuild, ScriptFileName) VALUES ('P', '1', '1', 'a.sql')")
        ' A second call must neither fail nor recreate the table, because the row inserted between
        ' the two calls must survive.
        SmartUpdaterInfo.CreateSmartUpdaterTableToDB()

        Dim row = Query("SELECT ScriptSeq, IsScriptRun, ScriptRunCount, IsScriptRunHasError FROM AcSmartUpdater").Rows.Cast(Of DataRow).Single()
        ' These are the column defaults: ScriptSeq 1, not run, run count 0, no error.
        Assert.Equal({"1", "N", "0", "N"}, row.ItemArray.Select(Function(v) v.ToString))
        Dim err As New SmartAccErrMsgList
        ' This statement is sent directly rather than through Execute, because an error is
        ' expected here. It repeats the same product, version and build with the default ScriptSeq
        ' 1, so it breaks the table's key.
        Call New SmartCommand("INSERT INTO AcSmartUpdater (ProductName, ProductVersion, ProductBuild, ScriptFileName) VALUES ('P', '1', '1', 'b.sql')").ExecuteNonQueryCommand(err)
        Assert.Contains("constraint", err.Text, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub UpdateScriptsRunOnceRecordErrorsAndSkipMissingOrExhaustedOnes()
        ' A line holding only "go", in either case, splits a script into separate batches.
        File.WriteAllText(Path.Combine(FFolder, "ok.sql"), "CREATE TABLE T1 (A int)" & vbCrLf & "go" & vbCrLf & "INSERT INTO T1 VALUES (1)" & vbCrLf & "GO")
        File.WriteAllText(Path.Combine(FFolder, "bad.sql"), "INSERT INTO NoSuchTable VALUES (1)")
        File.WriteAllText(Path.Combine(FFolder, "tired.sql"), "CREATE TABLE T4 (A int)")
        SmartUpdaterInfo.CreateSmartUpdaterTableToDB()
        ' The rows are: ok.sql, bad.sql, a missing file, tired.sql already run 4 times, and two
        ' version 2 rows that name a missing file.
        Execute("INSERT INTO AcSmartUpdater (ProductName, ProductVersion, ProductBuild, ScriptSeq, ScriptFileName, ScriptRunCount) VALUES " &
                "('P', '1', '1', 1, 'ok.sql', 0), ('P', '1', '1', 2, 'bad.sql', 0), ('P', '1', '1', 3, 'missing.sql', 0), ('P', '1', '1', 4, 'tired.sql', 4), ('P', '2', '1', 1, 'missing.sql', 0), ('P', '2', '1', 2, 'missing.sql', 0)")
        ' The script files are written into the same folder as this program path, so that is where
        ' the updater finds them.
        SmartUpdaterInfo.Instance().ProgramPath = Path.Combine(FFolder, "App.exe")

        SmartUpdaterInfo.RunUpdateScript()

        ' "ScriptRunDate IS NOT NULL" yields 1 or 0, which shows whether a run date was recorded.
        Dim rows = Query("SELECT IsScriptRun, ScriptRunCount, IsScriptRunHasError, ScriptRunDate IS NOT NULL, ErrorLog FROM AcSmartUpdater ORDER BY ProductVersion, ScriptSeq").Rows
        Assert.Equal({"Y", "1", "N", "1", ""}, rows(0).ItemArray.Select(Function(v) v.ToString))
        ' The failed script counts as a run attempt (count 1) and gets a run date, but it stays
        ' not run, with its error flagged.
        Assert.Equal({"N", "1", "Y", "1"}, rows(1).ItemArray.Take(4).Select(Function(v) v.ToString))
        Assert.Contains("NoSuchTable", rows(1)("ErrorLog").ToString)
        ' The missing file is skipped and leaves its row untouched: no count, no date, no error.
        Assert.Equal({"N", "0", "N", "0", ""}, rows(2).ItemArray.Select(Function(v) v.ToString))
        ' tired.sql is never attempted at a run count of 4; its count stays 4 and it gets no date.
        Assert.Equal({"N", "4", "N", "0", ""}, rows(3).ItemArray.Select(Function(v) v.ToString))
        Assert.Equal({"N", "0", "N", "0", ""}, rows(4).ItemArray.Select(Function(v) v.ToString))
        Assert.Equal({"N", "0", "N", "0", ""}, rows(5).ItemArray.Select(Function(v) v.ToString))
        Assert.Equal("1", Query("SELECT A FROM T1").Rows(0)(0).ToString)
        ' Table T4 is absent, which confirms that tired.sql never ran.
        Assert.Empty(Query("SELECT name FROM sqlite_master WHERE name = 'T4'").Rows)
    End Sub

End Class
