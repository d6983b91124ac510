Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports Xunit

' Runs AUServerNet against the SQL Server stand-in that stubs/sqlserver.sh starts, on folders and rows
' made for each test; results are read in the folders and in PostgreSQL's rows.
Public Class ServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Exposes the protected OnStart and OnStop of AUServerNet so that a test can run the service
    ''' in-process; OnStart gets Nothing for its arguments.
    ''' </summary>
    Private Class TestService
        Inherits AUServerNet

        Public Sub StartService()
            OnStart(Nothing)
        End Sub

        Public Sub StopService()
            OnStop()
        End Sub
    End Class

    ''' <summary>
    ''' Every folder a test makes lives under this root, which the constructor deletes and then
    ''' recreates the import folder in.
    ''' </summary>
    Private Const Root As String = "/tmp/auservernet/tests/"
    Private ReadOnly Service As New TestService
    Private ReadOnly Import As String = Root & "import"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with these tables emptied,
    ''' INTERVAL_UPLOAD set to 5, and no leftover root or app Data folder.
    ''' </summary>
    Public Sub New()
        Db("delete from client_interface; delete from client_parameter_tbl; delete from msg_center;" &
           "delete from last_number_counter; delete from interface_manual_workspace; delete from interface_manual_workspace_msg;" &
           "update system_config set cfg_value = '5' where cfg_code = 'INTERVAL_UPLOAD'")
        For Each folder As String In {Root, "/tmp/auservernet/app/Data"}
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
        Directory.CreateDirectory(Import)
    End Sub

    ''' <summary>
    ''' xUnit calls this after each test, stopping the service that the test may have started.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Service.StopService()
    End Sub

    Private Shared Function Db(ByVal sql As String) As String
        Using connection As New SqlConnection("Server=127.0.0.1,1433;Database=au;user id=sa;password=x")
            connection.Open()
            Return Convert.ToString(New SqlCommand(sql, connection).ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Takes the parameters as name and value pairs. For example, ("C1", "FTP_IMPORT", Import,
    ''' "FILENAME_PATTERN", "ORD*.TXT") inserts one client_interface row and two
    ''' client_parameter_tbl rows. The values are pasted into the SQL text, so none may contain a
    ''' single quote.
    ''' </summary>
    Private Shared Sub AddClient(ByVal client As String, ByVal ParamArray parameters() As String)
        Db("insert into client_interface values ('" & client & "')")
        For i As Integer = 0 To parameters.Length - 1 Step 2
            Db("insert into client_parameter_tbl values ('" & client & "', '', 'CLIENT_INTERFACE', '" & parameters(i) & "', '" & parameters(i + 1) & "')")
        Next
    End Sub

    ''' <summary>
    ''' Polls every 100 ms for up to 20 seconds, then asserts once more, so a condition that turns
    ''' true only at the deadline still passes.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim until As Date = Now.AddSeconds(20)
        While Not condition() And Now < until
            Threading.Thread.Sleep(100)
        End While
        Assert.True(condition())
    End Sub

    Private Function UploadedFile(ByVal name As String) As String
        Return File.ReadAllText(Path.Combine(Import, "UPLOADED", name))
    End Function

    <Fact>
    Public Sub StartRunsFirstPassThroughWorkspaceAndEnablesMinuteTimer()
        AddClient("C1", "FTP_IMPORT", Import, "FILENAME_PATTERN", "ORD*.TXT")
        File.WriteAllText(Path.Combine(Import, "ORD1.TXT"), "A,B,C" & vbCrLf & "1,2,3" & vbCrLf)
        Service.StartService()
        Assert.Equal("A,B,C" & vbCrLf & "1,2,3" & vbCrLf, UploadedFile("ORD1.TXT"))
        Assert.Equal("2", Db("select count(*) from interface_manual_workspace where client = 'C1' and maker = 'AUServerNet03' and upload_type = 'UPLOAD PICKLIST'"))
        Assert.True(Service.Timer2.Enabled)
        Assert.Equal(60000.0, Service.Timer2.Interval)
    End Sub

    <Fact>
    Public Sub StartWithoutDescriptionStaysIdle()
        AddClient("C1", "FTP_IMPORT", Import)
        File.WriteAllText(Path.Combine(Import, "PCK1.CSV"), "A,B")
        ' With this service name the private connection field stays Nothing, the timer stays off
        ' and the file is not touched.
        Service.ServiceName = "AUServerNetIdle"
        Service.StartService()
        Assert.Null(GetType(AUServerNet).GetField("connection", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Service))
        Assert.False(Service.Timer2.Enabled)
        Assert.True(File.Exists(Path.Combine(Import, "PCK1.CSV")))
    End Sub

    <Fact>
    Public Sub MinuteTickRunsPassWhenDueAndChangedIntervalReschedules()
        ' With an interval of 0, every tick has a pass due, and a Timer2 interval of 300 ms makes
        ' the ticks come quickly.
        Db("update system_config set cfg_value = '0' where cfg_code = 'INTERVAL_UPLOAD'")
        AddClient("C1", "FTP_IMPORT", Import)
        Service.StartService()
        Service.Timer2.Interval = 300
        File.WriteAllText(Path.Combine(Import, "PCK1.CSV"), "A,B")
        WaitFor(Function() File.Exists(Path.Combine(Import, "UPLOADED", "PCK1.CSV")))

        Db("update system_config set cfg_value = '60' where cfg_code = 'INTERVAL_UPLOAD'")
        ' Each reset to 'old' is rewritten only by a later heartbeat. Waiting for two rewrites in
        ' a row ensures that at least one whole tick began after the interval became 60.
        For i As Integer = 1 To 2
            Db("update last_number_counter set create_date = 'old'")
            WaitFor(Function() Db("select create_date from last_number_counter where doc_type = 'AUServerNet03'") <> "old")
        Next
        File.WriteAllText(Path.Combine(Import, "PCK2.CSV"), "A,B")
        For i As Integer = 1 To 2
            Db("update last_number_counter set create_date = 'old'")
            WaitFor(Function() Db("select create_date from last_number_counter where doc_type = 'AUServerNet03'") <> "old")
        Next
        ' PCK2 was written after the interval became 60, and it is still in place after two more
        ' ticks, so no pass was due.
        Assert.True(File.Exists(Path.Combine(Import, "PCK2.CSV")))
    End Sub

    <Fact>
    Public Sub MinuteTickGoesOnAfterAPassLosesTheDatabase()
        ' The upload sleeps for 60 seconds, which keeps the pass inside the database call while
        ' its connection is killed.
        Db("create or replace function slow_upload(file_name text, maker text, rtn_msg text) returns void language sql as 'select pg_sleep(60)'")
        Db("update system_config set cfg_value = '0' where cfg_code = 'INTERVAL_UPLOAD'")
        AddClient("C1", "FTP_IMPORT", Import, "ORDER_UPLOAD", "slow_upload")
        Service.StartService()
        Service.Timer2.Interval = 300
        File.WriteAllText(Path.Combine(Import, "PCK1.CSV"), "A,B")
        ' Pooling=false gives this connection a server session of its own that ClearAllPools below
        ' leaves alone. Its PostgreSQL backend survives the terminate because that query skips its
        ' own pid.
        Using held As New SqlConnection("Server=127.0.0.1,1433;Database=au;user id=sa;password=x;Pooling=false")
            held.Open()
            ' Waits until the upload call is running in a backend other than the one serving this
            ' query.
            WaitFor(Function() Db("select count(*) from pg_stat_activity where query like '%slow_upload%' and pid <> pg_backend_pid()") = "1")
            Db("update system_config set cfg_value = '60' where cfg_code = 'INTERVAL_UPLOAD'")
            ' Drops the test's pooled connections so that later Db calls open fresh ones instead
            ' of reusing a session whose backend is about to be killed.
            SqlConnection.ClearAllPools()
            ' The pass loses its connection and can't open another until the database is back.
            Try
                ' nologin blocks new PostgreSQL logins, and every other backend of au, including
                ' the service's, is terminated. The sleep keeps the database unreachable for two
                ' seconds, and Finally restores logins even if this throws.
                Call New SqlCommand("alter role postgres nologin; select count(pg_terminate_backend(pid)) from pg_stat_activity " &
                                    "where datname = 'au' and pid <> pg_backend_pid()", held).ExecuteScalar()
                Threading.Thread.Sleep(2000)
            Finally
                Call New SqlCommand("alter role postgres login", held).ExecuteNonQuery()
            End Try
        End Using
        ' A later heartbeat rewriting create_date shows that the minute timer kept ticking after
        ' the failed pass.
        Db("update last_number_counter set create_date = 'old'")
        WaitFor(Function() Db("select create_date from last_number_counter where doc_type = 'AUServerNet03'") <> "old")
    End Sub

    <Fact>
    Public Sub HeartbeatInsertsOneRowThenUpdatesIt()
        Service.StartService()
        ' The first call inserts the row with seq_group HEARTBEAT, and the second updates that
        ' same row, so the table ends with exactly one row, no longer 'old'.
        Service.Heartbeat()
        Assert.Equal("HEARTBEAT", Db("select seq_group from last_number_counter where doc_type = 'AUServerNet03'"))
        Db("update last_number_counter set create_date = 'old'")
        Service.Heartbeat()
        Assert.Equal("1", Db("select count(*) from last_number_counter where doc_type = 'AUServerNet03' and create_date <> 'old'"))
        Assert.Equal("1", Db("select count(*) from last_number_counter"))
    End Sub

    <Fact>
    Public Sub PassFallsBackToDataFolderAndPatternAndPassesOverEmptyMissingOrUnusableFolders()
        Dim data As String = "/tmp/auservernet/app/Data"
        Directory.CreateDirectory(data)
        File.WriteAllText(Path.Combine(data, "PCK1.CSV"), "A,B")
        File.WriteAllText(Path.Combine(data, "OTHER.TXT"), "A,B")
        For Each folder As String In {"orders", "unusable"}
            Directory.CreateDirectory(Root & folder)
            File.WriteAllText(Path.Combine(Root & folder, "PCK2.CSV"), "A,B")
        Next
        File.WriteAllText(Path.Combine(Root & "orders", "ORD2.TXT"), "A,B")
        ' A file named UPLOADED stops that folder from being created, so C4's PCK2.CSV stays where
        ' it is.
        File.WriteAllText(Path.Combine(Root & "unusable", "UPLOADED"), "")
        ' C1 has an empty folder and an empty pattern. It falls back to the app Data folder and to
        ' a pattern that takes PCK1.CSV but not OTHER.TXT.
        AddClient("C1", "FTP_IMPORT", "", "FILENAME_PATTERN", "")
        AddClient("C2", "FTP_IMPORT", Import)
        AddClient("C3", "FTP_IMPORT", Root & "missing")
        AddClient("C4", "FTP_IMPORT", Root & "unusable")
        AddClient("C5", "FTP_IMPORT", Root & "orders", "FILENAME_PATTERN", "ORD*.TXT")
        AddClient("C6", "FTP_IMPORT", Root & "orders")
        Service.StartService()
        Assert.True(File.Exists(Path.Combine(data, "UPLOADED", "PCK1.CSV")))
        Assert.True(File.Exists(Path.Combine(data, "OTHER.TXT")))
        Assert.False(Directory.Exists(Path.Combine(Import, "UPLOADED")))
        Assert.True(File.Exists(Path.Combine(Root & "unusable", "PCK2.CSV")))
        Assert.True(File.Exists(Path.Combine(Root & "orders", "UPLOADED", "PCK2.CSV")))
        ' string_agg over no rows is NULL, which Db gives as "", so none of these folders left a
        ' message.
        Assert.Equal("", Db("select string_agg(msg, ' | ') from msg_center"))
    End Sub

    <Fact>
    Public Sub ClaimedFileIsPassedOverAndEmptyFileIsReportedAndLeft()
        AddClient("C1", "FTP_IMPORT", Import)
        ' A name ending in the service's name counts as already claimed and is left unread. The
        ' empty PCK2.CSV is renamed to that claimed form, reported, and left there.
        File.WriteAllText(Path.Combine(Import, "PCK1.CSV.AUServerNet03"), "A,B")
        File.WriteAllText(Path.Combine(Import, "PCK2.CSV"), "")
        Service.StartService()
        Assert.Equal("A,B", File.ReadAllText(Path.Combine(Import, "PCK1.CSV.AUServerNet03")))
        Assert.True(File.Exists(Path.Combine(Import, "PCK2.CSV.AUServerNet03")))
        Assert.Equal("0", Db("select count(*) from interface_manual_workspace"))
        Assert.Contains("Data Import terminated.", Db("select msg from msg_center where userid = 'AUServerNet03' and ref = 'UPLOAD'"))
    End Sub

    <Fact>
    Public Sub DeadlockInOrderUploadGivesTheFileItsNameBack()
        Db("create or replace function deadlock_upload(file_name text, maker text, rtn_msg text) returns void language plpgsql as " &
           "$$ begin raise exception 'deadlock' using errcode = '40P01'; end $$")
        AddClient("C1", "FTP_IMPORT", Import, "ORDER_UPLOAD", "deadlock_upload")
        File.WriteAllText(Path.Combine(Import, "PCK1.CSV"), "A,B")
        Service.StartService()
        Assert.True(File.Exists(Path.Combine(Import, "PCK1.CSV")))
        Assert.Contains("deadlocked file", Db("select msg from msg_center"))
    End Sub

    <Fact>
    Public Sub FileFailingItsCheckInOrderUploadGoesToError()
        AddClient("C1", "FTP_IMPORT", Import, "ORDER_UPLOAD", "order_upload")
        ' The data row has two fields under a three-column header, so this file fails the check
        ' and goes to ERROR, while PCK2.CSV, whose row matches its header, goes to UPLOADED.
        File.WriteAllText(Path.Combine(Import, "PCK1.CSV"), "A,B,C" & vbCrLf & "1,2" & vbCrLf)
        File.WriteAllText(Path.Combine(Import, "PCK2.CSV"), "A,B,C" & vbCrLf & "1,2,3" & vbCrLf)
        Service.StartService()
        Assert.True(File.Exists(Path.Combine(Import, "ERROR", "PCK1.CSV")))
        Assert.True(File.Exists(Path.Combine(Import, "UPLOADED", "PCK2.CSV")))
    End Sub

    <Fact>
    Public Sub FileOfSameNameInUploadedIsKeptAsNextBackup()
        AddClient("C1", "FTP_IMPORT", Import)
        Directory.CreateDirectory(Path.Combine(Import, "UPLOADED"))
        ' _backup1 is taken, so the older UPLOADED copy becomes _backup2 and the new file takes
        ' its name.
        File.WriteAllText(Path.Combine(Import, "UPLOADED", "PCK1.CSV"), "old")
        File.WriteAllText(Path.Combine(Import, "UPLOADED", "PCK1.CSV_backup1"), "older")
        File.WriteAllText(Path.Combine(Import, "PCK1.CSV"), "new")
        Service.StartService()
        Assert.Equal("new", UploadedFile("PCK1.CSV"))
        Assert.Equal("older", UploadedFile("PCK1.CSV_backup1"))
        Assert.Equal("old", UploadedFile("PCK1.CSV_backup2"))
    End Sub

    <Fact>
    Public Sub FailingStepIsNamedInMessageCentre()
        AddClient("C1", "FTP_IMPORT", Import)
        File.WriteAllText(Path.Combine(Import, "PCK1.CSV"), "A,B")
        Db("alter function bi_upload_option(text, text, text) rename to bi_upload_option_off")
        Try
            Service.StartService()
        Finally
            Db("alter function bi_upload_option_off(text, text, text) rename to bi_upload_option")
        End Try
        Assert.StartsWith("Error in Stored Procedure - bi_upload_option -- ", Db("select msg from msg_center where userid = 'AUServerNet03' and maker = 'AUServerNet03' and ref = 'UPLOAD'"))
    End Sub

    <Fact>
    Public Sub DebugTraceGoesToOneFileADayNamedAfterService()
        Service.StartService()
        ' One trace file per service name and day, dated yyyyMMdd.
        Dim trace As String = Path.Combine("/tmp/auservernet/log", "AUServerNet03_" & Now.ToString("yyyyMMdd") & ".txt")
        Assert.Contains(" -- OnStart - End", File.ReadAllText(trace))
    End Sub

    <Fact>
    Public Sub MonoServiceStartsTheServiceAndSigtermStopsIt()
        AddClient("C1", "FTP_IMPORT", Import)
        File.WriteAllText(Path.Combine(Import, "PCK1.CSV"), "A,B")
        Dim trace As String = Path.Combine("/tmp/auservernet/log", "AUServerNet03_" & Now.ToString("yyyyMMdd") & ".txt")
        File.Delete(trace)
        ' mono-service hosts the built assembly with its lock file under Root, which the
        ' constructor deletes.
        Dim host As Process = Process.Start("mono-service", "--debug -l:" & Root & "AU1.lock " & GetType(AUServerNet).Assembly.Location)
        Try
            WaitFor(Function() File.Exists(Path.Combine(Import, "UPLOADED", "PCK1.CSV")))
            ' SIGTERM must make the host stop the service and exit within 20 seconds, leaving " --
            ' on stop" in the trace.
            Process.Start("kill", "-TERM " & host.Id).WaitForExit()
            Assert.True(host.WaitForExit(20000))
            Assert.Contains(" -- on stop", File.ReadAllText(trace))
        Finally
            ' Kills a host that has not exited so that it does not outlive the test.
            If Not host.HasExited Then host.Kill()
        End Try
    End Sub
End Class
