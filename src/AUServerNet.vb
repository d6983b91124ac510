' Runs as a Windows service that, on a one-minute timer, polls a SQL Server database for an upload
' interval and, whenever that interval has passed, imports matching text files for every
' configured client into workspace tables. OnStart reads registry settings, builds the shared
' SqlConnection and runs one upload pass before enabling Timer2. Each tick then rereads
' INTERVAL_UPLOAD, writes a heartbeat row and calls RunUpload once NextRun is reached. RunUpload
' sets the per-client fields sClient, DataDir and FileNamePattern. Init_Dir then normalizes
' DataDir and prepares the UPLOADED and ERROR subfolders, Start_Upload sends each file line by
' line to stored procedures, and MoveFile with Move_File2 files the processed files into those
' subfolders. Errors go to a message-center procedure through Write_Msg_Center, and optional
' diagnostics go to a daily text file through Trace.
Imports System.ServiceProcess
Imports System.Data.SqlClient
Imports System.IO


''' <summary>
''' The service class. All methods share the fields below, so the per-client values set in RunUpload
''' are the ones Init_Dir, Start_Upload and MoveFile read.
''' </summary>
Public Class AUServerNet
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' Drives the periodic work. Its designer interval of 3000 ms is replaced by 60000 ms in
    ''' OnStart, so Elapsed fires once a minute and only decides whether an upload is due.
    ''' </summary>
    Friend WithEvents Timer2 As System.Timers.Timer
    Private ConnectionString As String
    ''' <summary>
    ''' One connection is shared by every method. OnStart opens it, the other methods reopen it on
    ''' demand when its State is Closed, and RunUpload closes it at the end of a pass.
    ''' </summary>
    Private connection As SqlConnection
    ''' <summary>
    ''' Shared SqlDataReader reused by OnStart, RunUpload, Start_Upload and MoveFile. It has to be
    ''' closed before the connection runs another command, because a connection without multiple
    ''' active result sets allows only one open reader at a time.
    ''' </summary>
    Private reader As SqlDataReader
    Private sUserID As String
    Private sPassword As String
    ''' <summary>
    ''' Per-client import folder read from FTP_IMPORT. Once Init_Dir has succeeded it ends with a
    ''' backslash or drive colon, which the plain string joins such as DataDir &amp; NewFName rely
    ''' on.
    ''' </summary>
    Private DataDir As String
    Private TempDir As String
    ''' <summary>
    ''' UPLOADED\ and ERROR\ under DataDir, set by Init_Dir and used by MoveFile as the move
    ''' targets.
    ''' </summary>
    Private DataUploadDir As String
    Private DataErrorDir As String
    ''' <summary>
    ''' Client code currently being processed, set on each loop iteration in RunUpload and read by
    ''' Start_Upload.
    ''' </summary>
    Private sClient As String
    ''' <summary>
    ''' Wildcard passed to Directory.GetFiles, taken from FILENAME_PATTERN, with PCK*.CSV used when
    ''' that is blank.
    ''' </summary>
    Private FileNamePattern As String
    Private CommandLine As String
    ''' <summary>
    ''' Interval in minutes last applied to NextRun. A tick that reads a different value resets the
    ''' schedule instead of uploading.
    ''' </summary>
    Private Old_Interval_Upload As Long
    Private New_Interval_Upload As Long
    ''' <summary>
    ''' Time of the next due upload. It is advanced by whole intervals from its previous value, not
    ''' from the tick time.
    ''' </summary>
    Private NextRun As Date
    Private sServiceName As String
    ''' <summary>
    ''' Fixed text searched for in file names. A name containing it has already been renamed through
    ''' NewName, so Start_Upload skips that file.
    ''' </summary>
    Private OnlyServiceName As String
    Private firstname As String
    Private TraceFile As String
    ''' <summary>
    ''' Description text of the service from the registry, used as the subkey name for all other
    ''' settings.
    ''' </summary>
    Private WMSRegistryKey As String
    ''' <summary>
    ''' Procedure named by the client's ORDER_UPLOAD parameter. Empty means files go to the
    ''' workspace and through bi_upload_option only.
    ''' </summary>
    Private OrderUploadProcedure As String = ""
    ''' <summary>
    ''' ApplicationPaths &amp; "\Data", used when a client has no FTP_IMPORT folder.
    ''' </summary>
    Private DefaultDataDir As String
    ''' <summary>
    ''' Any non-empty value turns Trace on. It starts empty, so Trace calls made before OnStart
    ''' reads the registry write nothing.
    ''' </summary>
    Private sDebug As String = ""
    ''' <summary>
    ''' Folder for the trace files. It falls back to a fixed temp path when the registry value is
    ''' missing.
    ''' </summary>
    Private sDebugLogPath As String

#Region " Component Designer generated code "

    'The main entry point for the process
    <MTAThread()> <System.Diagnostics.DebuggerNonUserCode()> Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        '
        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New AUServerNet}

        ' Run blocks and hands control to the Service Control Manager, which calls OnStart and
        ' OnStop on the AUServerNet instance.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do Not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Timer2 = New System.Timers.Timer
        CType(Me.Timer2, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer2
        '
        Me.Timer2.Interval = 3000
        '
        'AUServerNet
        '
        Me.ServiceName = "AUServerNet03"
        CType(Me.Timer2, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            ' Base disposal sits in Finally so it still runs if disposing the component container
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

#End Region



    ''' <summary>
    ''' Appends one timestamped line to a per-day file named ServiceName_yyyyMMdd.txt in
    ''' sDebugLogPath. The "0#" format pads month 3 and day 7 to "0307". Write errors are swallowed,
    ''' so tracing never interrupts an upload.
    ''' </summary>
    Private Sub Trace(ByVal LogMsg As String)

        ' sDebug holds Nothing when the registry value is absent, and VB treats Nothing = "" as
        ' True, so tracing stays off in that case too.
        If sDebug = "" Then
            Exit Sub
        End If

        ' The name is rebuilt on every call, so a run that crosses midnight rolls over to a new
        ' file.
        TraceFile = sDebugLogPath & "\" & ServiceName & "_" & Now.Year & Format(Now.Month, "0#") & Format(Now.Day, "0#") & ".txt"
        Dim f As StreamWriter
        Try
            ' Append mode creates the file when it is missing. The file is opened and closed per
            ' message, so no handle stays open between calls.
            f = My.Computer.FileSystem.OpenTextFileWriter(TraceFile, True)
            f.WriteLine(Now & " -- " & LogMsg)
            f.Close()
        Catch e As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads the registry settings, opens the connection, reads the first interval, runs one upload
    ''' pass and only then enables Timer2.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        Dim ServerName As String
        Dim UserId As String
        Dim Password As String
        Dim DatabaseName As String
        Dim AuthMode As String
        Dim NullVal As Object
        Dim MsgVal As Object
        Dim SelectSQL As String
        Dim registry_key As String
        Dim interval_upload As Long
        Dim KeyPath As String
        Dim DebugKeyPath As String

        ' ServiceName comes from InitializeComponent, and the Services registry key read below
        ' must carry the same name.
        sServiceName = Me.ServiceName
        OnlyServiceName = "AUServerNet"

        Try
            KeyPath = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\" & sServiceName
            ' The Description value names the application subkey used below. If it is missing,
            ' OnStart returns before the connection or timer are set up, so the service keeps
            ' running but Timer2 is never enabled.
            WMSRegistryKey = My.Computer.Registry.GetValue(KeyPath, "Description", Nothing)
            If WMSRegistryKey = "" Then
                Exit Sub
            End If

            ' The Data value under Application Paths is the root whose \Data subfolder becomes the
            ' default import folder.
            KeyPath = "HKEY_LOCAL_MACHINE\SOFTWARE\CysaZo Solutions\" & WMSRegistryKey & "\Application Paths"
            Dim ApplicationPaths As String = My.Computer.Registry.GetValue(KeyPath, "Data", Nothing)
            DebugKeyPath = "HKEY_LOCAL_MACHINE\SOFTWARE\CysaZo Solutions\" & WMSRegistryKey & "\Debug"
            sDebug = My.Computer.Registry.GetValue(DebugKeyPath, "AUServer Debug", Nothing)
            DefaultDataDir = ApplicationPaths & "\Data"
            sDebugLogPath = My.Computer.Registry.GetValue(DebugKeyPath, "AUServer LogPath", Nothing)
            ' With Nothing, the comparison with "" is already True. The default log folder is
            ' created just below when it does not exist.
            If sDebugLogPath = "" Or sDebugLogPath Is Nothing Then
                sDebugLogPath = "C:\Windows\temp\AUServer"
            End If
            If My.Computer.FileSystem.DirectoryExists(sDebugLogPath) = False Then
                My.Computer.FileSystem.CreateDirectory(sDebugLogPath)
            End If

        Catch ex As Exception

        End Try

        ' Reached even when a registry read threw, with only the fields set before the failure.
        Trace("1")

        sUserID = sServiceName

        ' The Network Connection subkey supplies the database name, user id and server for the
        ' connection string.
        registry_key = "HKEY_LOCAL_MACHINE\SOFTWARE\CysaZo Solutions\" & WMSRegistryKey & "\Network Connection"
        DatabaseName = My.Computer.Registry.GetValue(registry_key, "Application Database", Nothing)
        AuthMode = My.Computer.Registry.GetValue(registry_key, "Database DSN", Nothing)
        UserId = My.Computer.Registry.GetValue(registry_key, "Database UID", Nothing)
        ServerName = My.Computer.Registry.GetValue(registry_key, "Server", Nothing)

        ' Uses SQL authentication (Integrated Security=FALSE) with the registry user id.
        ConnectionString = "user id=" & UserId & ";password=YOUR_DB_PASSWORD" & _
                            ";Server=" & ServerName & ";Integrated Security=FALSE" & ";Database=" & DatabaseName
        connection = New SqlConnection(ConnectionString)

        ' The SYSTEM_CONFIG row INTERVAL_UPLOAD holds the upload interval in minutes in cfg_value.
        ' CommandTimeout 0 removes the time limit.
        Dim command As New SqlCommand("SELECT top 1 * FROM SYSTEM_CONFIG WHERE CFG_CODE = 'INTERVAL_UPLOAD'", connection)
        command.CommandType = CommandType.Text
        command.CommandTimeout = 0

        ' Opened outside any Try, so a failed connection ends OnStart with an exception.
        connection.Open()

        Try
            reader = command.ExecuteReader()
            reader.Read()
            ' Val parses the leading number: "15" gives 15, and text with no leading digits gives
            ' 0. If there is no row, Read returns False, the column access throws, and control
            ' goes to the Catch.
            interval_upload = Val(reader("cfg_value").ToString)
            reader.Close()
        Catch ex As Exception
            Trace("OnStart - SYSTEM_CONFIG Exception")
            Dim l_msg As String = "Error in reading cfg_value - OnStartup -- " & ex.Message
            ' End stops the whole process after logging, so a service that cannot read its
            ' interval does not keep running.
            Call Write_Msg_Center("UPLOAD", l_msg)
            End
        End Try

        Old_Interval_Upload = interval_upload
        NextRun = Now
        ' Example: an interval of 5 with a start at 10:00 gives NextRun 10:05. The RunUpload call
        ' below is the immediate first pass.
        NextRun = NextRun.AddMinutes(interval_upload)

        Timer2.Interval = 60000
        ' Kept disabled during the first pass so no tick can start a second pass on the same
        ' connection.
        Timer2.Enabled = False
        Trace("OnStart - b4 RunUpload")
        Call RunUpload()
        Trace("OnStart - After RunUpload")
        Timer2.Enabled = True

        Trace("OnStart - End")
    End Sub

    ''' <summary>
    ''' Only stops further ticks. A pass already in progress carries on.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        Trace("on stop")
        Timer2.Enabled = False
    End Sub

    ''' <summary>
    ''' Runs once a minute on a thread-pool thread. It rereads the interval, writes the heartbeat,
    ''' then either uploads when NextRun has passed or reschedules when the interval has changed.
    ''' </summary>
    Private Sub Timer2_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer2.Elapsed
        If connection.State = ConnectionState.Closed Then
            connection.Open()
        End If

        Dim interval_upload As Long
        Dim command As New SqlCommand("SELECT top 1 * FROM SYSTEM_CONFIG WHERE CFG_CODE = 'INTERVAL_UPLOAD'", connection)
        command.CommandType = CommandType.Text
        command.CommandTimeout = 0

        Dim ConfigReader As SqlDataReader = Nothing
        Try
            ConfigReader = command.ExecuteReader()
            ConfigReader.Read()
            ' If the read fails, interval_upload stays 0, so the changed-interval branch below
            ' follows unless the old value was also 0.
            interval_upload = Val(ConfigReader("cfg_value").ToString)
            ConfigReader.Close()
        Catch ex As Exception
            If ConfigReader IsNot Nothing Then ConfigReader.Close()
            Dim l_msg As String = "Error in reading cfg_value - Timer2_Elapsed -- " & ex.Message
            Call Write_Msg_Center("UPLOAD", l_msg)
        End Try

        ' Runs on every tick, whether or not an upload is due.
        Heartbeat()

        ' Example: with Old 5 and NextRun 10:05, ticks at 10:01 to 10:04 return here, and the
        ' 10:05 tick moves NextRun to 10:10 and uploads. With an interval of 0, NextRun never
        ' moves ahead of Now, so every tick uploads.
        If Old_Interval_Upload = interval_upload Then
            If Now < NextRun Then Exit Sub
            ' Advanced before the upload and from the old NextRun, so a long pass does not shift
            ' the schedule. If a pass overruns several intervals, the following ticks catch up one
            ' interval at a time.
            NextRun = NextRun.AddMinutes(Old_Interval_Upload)
            ' Disabling the timer prevents overlapping passes, and the Finally re-enables it even
            ' when RunUpload throws.
            Timer2.Enabled = False
            Try
                Call RunUpload()
            Finally
                Timer2.Enabled = True
            End Try
        Else
            ' A changed value restarts the schedule from now. For example, changing 5 to 10 at
            ' 10:03 gives NextRun 10:13, with no upload on this tick.
            NextRun = Now
            NextRun = NextRun.AddMinutes(interval_upload)
            Old_Interval_Upload = interval_upload
        End If

    End Sub

    ''' <summary>
    ''' Records liveness in last_number_counter as one row per service name with seq_group
    ''' Heartbeat, whose create_date is set to the current time as text. It is called on each tick
    ''' and around each file in Start_Upload, so the timestamp stays fresh during long passes.
    ''' </summary>
    Public Sub Heartbeat()
        Dim SelectSQL As String

        If connection.State = ConnectionState.Closed Then
            connection.Open()
        End If

        SelectSQL = "select top 1 * from last_number_counter where doc_type = @doc_type and seq_group = 'Heartbeat'"
        Dim command As New SqlCommand(SelectSQL, connection)
        command.CommandType = CommandType.Text
        command.CommandTimeout = 0
        command.Parameters.AddWithValue("@doc_type", sServiceName)
        Dim reader As SqlDataReader = command.ExecuteReader()

        ' With no row yet, one is inserted; otherwise create_date is updated. The same command
        ' object is reused, keeping @doc_type and adding @create_date.
        If reader.HasRows = False Then
            reader.Close()
            command.CommandText = "INSERT INTO last_number_counter (doc_type, seq_group, create_date) VALUES " & _
                                   " (@doc_type, 'HEARTBEAT', @create_date) "
            command.CommandType = CommandType.Text
            ' CStr(Now) formats with the current culture, so the stored text follows the regional
            ' settings of the account running the service.
            command.Parameters.AddWithValue("@create_date", CStr(Now))
            Try
                command.ExecuteNonQuery()
            Catch ex As Exception
                Dim l_msg As String = "Error inserting last_number_counter for heartbeat -- " & ex.Message
                Call Write_Msg_Center("UPLOAD", l_msg)
            End Try

        Else
            reader.Close()
            command.CommandText = "UPDATE last_number_counter set create_date = @create_date where doc_type = @doc_type" & _
                                  " and seq_group = 'Heartbeat'"
            command.CommandType = CommandType.Text
            command.Parameters.AddWithValue("@create_date", CStr(Now))
            Try
                command.ExecuteNonQuery()
            Catch ex As Exception
                Dim l_msg As String = "Error updating last_number_counter for heartbeat -- " & ex.Message
                Call Write_Msg_Center("UPLOAD", l_msg)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Loads the client codes from client_interface_get into a list first. For each client it then
    ''' reads FTP_IMPORT and FILENAME_PATTERN and runs Init_Dir and Start_Upload when the folder
    ''' holds any file.
    ''' </summary>
    Public Sub RunUpload()
        Dim newCommand As SqlCommand
        Dim FReader As SqlDataReader
        Dim command As SqlCommand
        Dim SelectSQL As String
        Dim List As ArrayList

        If connection.State = ConnectionState.Closed Then
            connection.Open()
        End If

        newCommand = New SqlCommand("client_interface_get", connection)
        newCommand.CommandType = CommandType.StoredProcedure

        List = New ArrayList

        Try
            reader = newCommand.ExecuteReader()
            If reader.HasRows Then
                While reader.Read()
                    ' Collected into memory so the reader can be closed before the per-client
                    ' procedures run on the same connection.
                    List.Add(reader("client"))
                End While
            End If

        Catch ex As Exception
            Dim l_msg As String = "Error in Stored Procedure - client_interface_get - SQLCommand.ExecuteReader -- " & ex.Message
            Call Write_Msg_Center("UPLOAD", l_msg)
        Finally
            reader.Close()
        End Try

        ' With no clients, the connection is closed and the pass ends; the next tick reopens it.
        If List.Count = 0 Then
            connection.Close()
            Exit Sub
        End If

        Trace("3 - b4 client loop")

        Dim i As Integer
        For i = 0 To List.Count() - 1
            ' newCommand is reused, and Clear drops the previous parameters before the four lookup
            ' parameters are added.
            newCommand.CommandText = "client_parameter_tbl_get"
            newCommand.CommandType = CommandType.StoredProcedure
            sClient = List(i).ToString

            newCommand.Parameters.Clear()
            newCommand.Parameters.AddWithValue("@Client", sClient)
            newCommand.Parameters.AddWithValue("@customer", "")
            newCommand.Parameters.AddWithValue("@reference", "CLIENT_INTERFACE")

            ' The FTP_IMPORT param_value is the client's import folder. An empty result falls back
            ' to DefaultDataDir further down.
            newCommand.Parameters.AddWithValue("@param_code", "FTP_IMPORT")
            Try
                reader = newCommand.ExecuteReader()
                If Not reader Is Nothing Then
                    If reader.HasRows Then
                        reader.Read()
                        DataDir = reader("param_value").ToString
                    Else
                        DataDir = ""
                    End If
                Else
                    DataDir = ""
                End If
            Catch ex As Exception
                Dim l_msg As String = "Error in Stored Procedure - client_parameter_tbl_get - FTP_IMPORT -- " & ex.Message
                Call Write_Msg_Center("UPLOAD", l_msg)
                ' Exit Sub ends the whole pass here, leaving the remaining clients for the next
                ' due run.
                Exit Sub
            Finally
                reader.Close()
            End Try

            ' The same key parameters are kept, and only the parameter code changes, to
            ' FILENAME_PATTERN.
            newCommand.Parameters("@Param_Code").Value = "FILENAME_PATTERN"
            Try
                reader = newCommand.ExecuteReader()
                If reader.HasRows Then
                    reader.Read()
                    Trace("6.220 - after execute reader")
                    FileNamePattern = reader("param_value").ToString
                    Trace("6.221 - after reading FileNamePattern and pattern is :" & FileNamePattern)
                Else
                    FileNamePattern = ""
                End If
                reader.Close()
                Trace("6.222 - after close")
            Catch ex As Exception
                Trace("6.23 - EXCEPTION occurs - " & ex.Message)
                FileNamePattern = "PCK*.CSV"
                Dim l_msg As String = "Error in Stored Procedure - client_parameter_tbl_get - FILENAME_PATTERN -- " & ex.Message
                Call Write_Msg_Center("UPLOAD", l_msg)
                Exit Sub
            End Try

            Trace("6.24 - after execute reader")
            ' A blank or missing pattern falls back to PCK*.CSV.
            If Trim(FileNamePattern) = "" Then
                FileNamePattern = "PCK*.CSV"
            End If
            Trace("6.241 - FileNamePattern is " & FileNamePattern)

            Trace("----------------------")
            Trace(DataDir)
            Trace("----------------------")


            Trace("5 - after read DataDir")
            ' Example: an application path of D:\App with no FTP_IMPORT value gives DataDir
            ' D:\App\Data.
            If Trim(DataDir) = "" Then
                DataDir = DefaultDataDir
            End If

            Trace(My.Computer.FileSystem.DirectoryExists(DataDir))
            Trace(Directory.Exists(DataDir))
            If My.Computer.FileSystem.DirectoryExists(DataDir) Then

                Trace("6 - DataDir exist")

                Dim sFileList() As String
                ' Any file counts here, whatever its name. Start_Upload applies FileNamePattern
                ' itself.
                sFileList = Directory.GetFiles(DataDir & "\")
                Trace("6.1 - DataDir exist")
                ' GetUpperBound(0) is -1 for an empty array, so this tests for at least one file.
                If sFileList.GetUpperBound(0) <> -1 Then
                    Dim rc As Integer
                    Trace("6.2 - b4 Init_Dir()")
                    ' Init_Dir returns 1 on failure, and only other results start the upload. It
                    ' also appends the trailing backslash to DataDir and sets the UPLOADED and
                    ' ERROR folders that MoveFile uses.
                    rc = Init_Dir()
                    Trace("6.3 - after Init_Dir()")
                    If rc <> 1 Then
                        Trace("7 - b4 start upload")
                        Call Start_Upload()
                        Trace("8 - after upload done FOR   ----------------------------> " & sClient)
                    End If
                End If
            End If
            Trace("8.2 - b4 next loop")
        Next
        Trace("9 - FINISH LOOPING ALL CLIENTS --------------------------------------")
        ' Closed after the last client; the next tick reopens it.
        connection.Close()
    End Sub

    ''' <summary>
    ''' Each file in DataDir that matches FileNamePattern is claimed by renaming, its lines are
    ''' written to the workspace through interface_manual_workspace_update, and then
    ''' bi_upload_option or the client's ORDER_UPLOAD procedure runs. It relies on RunUpload and
    ''' Init_Dir having set sClient, DataDir and FileNamePattern.
    ''' </summary>
    Private Sub Start_Upload()
        Dim InFile As String = ""
        Dim List As ArrayList
        Dim X As Integer = 0
        Dim command As New SqlCommand
        Dim SelectSQL As String
        Dim ClientReader As SqlDataReader
        Dim newCommand As SqlCommand
        Dim UploadPickList As Boolean
        Dim SQLError As String

        command.Connection = connection
        command.CommandTimeout = 0

        Dim sFileList() As String
        Dim infl As String

        sFileList = Directory.GetFiles(DataDir, FileNamePattern)
        ' Clears this service's earlier workspace messages only when at least one file matches.
        ' MoveFile later reads the messages for the same user id.
        If sFileList.GetUpperBound(0) <> -1 Then
            Try
                command.CommandText = "interface_manual_workspace_msg_delete "
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@userid", sUserID)
                command.ExecuteNonQuery()
            Catch ex As Exception
                Dim l_msg As String = "Error in Stored Procedure - interface_manual_workspace_msg_delete -- " & ex.Message
                Call Write_Msg_Center("UPLOAD", l_msg)
            End Try
        End If

        ' The same command then looks up ORDER_UPLOAD for the client. A missing row or an empty
        ' value selects the picklist path.
        command.Parameters.Clear()
        command.CommandText = "client_parameter_tbl_get"
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@Client", sClient)
        command.Parameters.AddWithValue("@Customer", "")
        command.Parameters.AddWithValue("@Reference", "CLIENT_INTERFACE")
        command.Parameters.AddWithValue("@Param_Code", "ORDER_UPLOAD")
        Trace("10 - b4 execute sp for ORDER_UPLOAD")
        Trace(sClient)
        Trace("----------------------")

        ' check upload procedure, if empty then upload file to workspace table only
        Try
            reader = command.ExecuteReader()
            If reader.HasRows Then
                reader.Read()
                OrderUploadProcedure = reader("param_value").ToString
                If OrderUploadProcedure = "" Then
                    UploadPickList = True
                Else
                    UploadPickList = False
                End If
                Trace("10.1 ")
            Else
                UploadPickList = True
                Trace("10.2 ")
            End If
            reader.Close()
        Catch ex As Exception
            Trace("10.3 ")
            Dim l_msg As String = "Error in Stored Procedure - client_parameter_tbl_get - ORDER_UPLOAD -- " & ex.Message
            Call Write_Msg_Center("UPLOAD", l_msg)
            Exit Sub
        End Try
        Trace("11 - after execute sp for ORDER_UPLOAD")

        Dim fName As String
        Dim NewFName As String
        Dim sData As String
        Dim lSameFile As Boolean
        X = 0
        Trace(DataDir)
        Trace(FileNamePattern)
        Dim InFName As String = ""
        ' The file list is taken once here, so files added during the loop wait for the next pass.
        ' X counts every matched file, including those skipped below, and decides whether MoveFile
        ' runs.
        For Each InFName In Directory.GetFiles(DataDir, FileNamePattern)
            X = X + 1
            InFile = InFName
            ' Inside the loop this local StreamReader hides the reader field, which was used above
            ' for the ORDER_UPLOAD lookup.
            Dim reader As StreamReader

            Trace("b4 heartbeat" & InFile)
            Call Heartbeat()
            Trace("after heartbeat" & InFile)
            lSameFile = False
            fName = My.Computer.FileSystem.GetName(InFile)
            ' A name that already contains AUServerNet was renamed earlier and is skipped.
            If InStr(fName, OnlyServiceName) <= 0 Then
                Try
                    ' Example: ServiceName AUServerNet03 turns PCK001.CSV into
                    ' PCK001.CSV.AUServerNet03. That name contains the prefix, so later passes
                    ' skip it.
                    NewFName = NewName(fName)
                    My.Computer.FileSystem.RenameFile(InFile, NewFName)
                    ' RenameFile takes a bare name and keeps the folder, so the full path is
                    ' rebuilt from DataDir, which ends with a backslash after Init_Dir.
                    InFile = DataDir & NewFName
                    Trace("*****************")
                    Trace("FILE rename done *****************")
                    Trace("*****************")
                Catch ex As FileNotFoundException
                    Continue For
                Catch ex As Exception
                    Dim l_msg As String = "Error from Renaming file -- " & ex.Message
                    Call Write_Msg_Center("UPLOAD", l_msg)
                    Continue For
                End Try

                Trace("12 - after file rename")
                ' Opened with the platform's default encoding rather than a fixed one.
                reader = New StreamReader(InFile, System.Text.Encoding.Default)
                ' Peek returning -1 means the file is empty. That is reported, and the file is
                ' left renamed with no further procedures run.
                If reader.Peek = -1 Then
                    Call Write_Msg_Center("UPLOAD", "Error opening " & InFile & ".  Data Import terminated.")
                    Try
                        reader.Close()
                    Catch ex As Exception
                    End Try

                Else
                    Try
                        ' Clears the client's workspace rows for this maker before loading, so
                        ' each file starts from an empty workspace.
                        command.CommandText = "interface_manual_workspace_delete "
                        command.CommandType = CommandType.StoredProcedure
                        command.Parameters.Clear()
                        command.Parameters.AddWithValue("@client", sClient)
                        command.Parameters.AddWithValue("@maker", sUserID)
                        command.ExecuteNonQuery()
                    Catch ex As Exception
                        Dim l_msg As String = "Error in Stored Procedure - interface_manual_workspace_delete -- " & ex.Message
                        Call Write_Msg_Center("UPLOAD", l_msg)
                    End Try
                    Trace("13 ")

                    ' lSameFile marks that this file's parameters are already built, so later
                    ' lines only replace @data_string instead of rebuilding the collection.
                    lSameFile = False
                    While reader.Peek <> -1
                        sData = reader.ReadLine
                        Trace("Unicode  : " & Now.Year & Format(Now.Month, "0#") & Format(Now.Day, "0#") & CStr(Now.Ticks) & sData)

                        ' Both branches send one call per line. The picklist branch passes UPLOAD
                        ' PICKLIST as @Upload_Type, while the other passes the file path. A failed
                        ' line is logged and reading continues with the next line.
                        If UploadPickList = True Then
                            If lSameFile = True Then
                                command.Parameters("@data_string").Value = sData
                            Else
                                command.Parameters.Clear()
                                ' CommandType is still StoredProcedure from the delete step above.
                                command.CommandText = "interface_manual_workspace_update"
                                command.Parameters.AddWithValue("@Client", sClient)
                                command.Parameters.AddWithValue("@Upload_Type", "UPLOAD PICKLIST")
                                command.Parameters.AddWithValue("@file_name", InFile)
                                command.Parameters.AddWithValue("@data_string", sData)
                                command.Parameters.AddWithValue("@maker", sUserID)
                                lSameFile = True
                            End If
                            Try
                                command.ExecuteNonQuery()
                            Catch ex As Exception
                                Dim l_msg As String = "Error in Stored Procedure (UPLOAD PICKLIST)- interface_manual_workspace_update - reading text file -- " & ex.Message
                                Call Write_Msg_Center("UPLOAD", l_msg)
                            End Try
                            Trace("14")
                        Else
                            If lSameFile = True Then
                                command.Parameters("@data_string").Value = sData
                            Else
                                command.Parameters.Clear()
                                command.CommandText = "interface_manual_workspace_update"
                                command.Parameters.AddWithValue("@Client", sClient)
                                command.Parameters.AddWithValue("@Upload_Type", InFile)
                                command.Parameters.AddWithValue("@data_string", sData)
                                command.Parameters.AddWithValue("@file_name", InFile)
                                command.Parameters.AddWithValue("@maker", sUserID)
                                lSameFile = True
                            End If
                            Try
                                command.ExecuteNonQuery()
                            Catch ex As Exception
                                Dim l_msg As String = "Error in Stored Procedure - interface_manual_workspace_update - reading text file -- " & ex.Message
                                Call Write_Msg_Center("UPLOAD", l_msg)
                            End Try
                            Trace("15")
                        End If
                    End While
                    reader.Close()
                    ' Runs again after the file is read, before the processing procedure, which
                    ' may take a long time.
                    Call Heartbeat()
                    If UploadPickList = True Then
                        Try
                            command.Parameters.Clear()
                            ' Picklist path: bi_upload_option, with an empty option, processes
                            ' what the workspace now holds for the client.
                            command.CommandText = "bi_upload_option"
                            command.CommandType = CommandType.StoredProcedure
                            command.Parameters.AddWithValue("@Client", sClient)
                            command.Parameters.AddWithValue("@Upload_option", "")
                            command.Parameters.AddWithValue("@maker", sUserID)
                            command.ExecuteNonQuery()
                        Catch ex As Exception
                            Dim l_msg As String = "Error in Stored Procedure - bi_upload_option -- " & ex.Message
                            Call Write_Msg_Center("UPLOAD", l_msg)
                        End Try
                        Trace("16")
                    Else
                        Try
                            command.Parameters.Clear()
                            ' The other path runs the procedure named by ORDER_UPLOAD with the
                            ' file path, the maker and @rtn_msg "N".
                            command.CommandText = OrderUploadProcedure
                            command.CommandType = CommandType.StoredProcedure
                            command.Parameters.AddWithValue("@file_name", InFile)
                            command.Parameters.AddWithValue("@maker", sUserID)
                            command.Parameters.AddWithValue("@rtn_msg", "N")
                            command.ExecuteNonQuery()
                            Trace("20")
                        Catch ex As SqlException
                            ' SqlException.Number picks the handling. Numbers 3903 and others are
                            ' only logged, while 1205 (deadlock victim) also renames the file back
                            ' so a later pass reads it again.
                            Select Case ex.Number
                                Case 3903
                                    'Error 3903 - Rollback transaction
                                    Trace("21 - ERROR 3903 - ")
                                    SQLError = "SQLException Err Msg (RollBack Trans.)-- " & ex.Message
                                    Call Write_Msg_Center("UPLOAD", SQLError)
                                Case 1205
                                    'Error 1205 - Deadlock error
                                    Trace("22 - ERROR 1205 - ")
                                    SQLError = "Ex Err Msg (deadlocked file) -- " & InFile & " -- " & ex.Message
                                    Call Write_Msg_Center("UPLOAD", SQLError)
                                    fName = My.Computer.FileSystem.GetName(InFile)
                                    ' Strips the appended service name, e.g.
                                    ' PCK001.CSV.AUServerNet03 back to PCK001.CSV. Without the
                                    ' prefix the file is no longer skipped.
                                    NewFName = RevertOrgName(fName)
                                    My.Computer.FileSystem.RenameFile(InFile, NewFName)
                                Case Else
                                    Trace("23 - ERROR - ")
                                    SQLError = "Other Exception Err Msg -- " & ex.Message
                                    Call Write_Msg_Center("UPLOAD", SQLError)
                            End Select
                        End Try
                    End If
                End If

            End If

        Next
        ' MoveFile runs whenever at least one file matched the pattern, even if every one of them
        ' was skipped.
        If X > 0 Then
            Trace("MoveFile - b4 MoveFile")
            Call MoveFile()
            Trace("MoveFile - after MoveFile")
        End If

    End Sub

    ''' <summary>
    ''' Appends a dot and the service name to mark the file as claimed. The result is a bare name
    ''' for RenameFile, and since no return type is declared the function returns Object.
    ''' </summary>
    Private Function NewName(ByVal InOrgFileName As String)
        Dim RetName As String = ""
        RetName = InOrgFileName & "." & ServiceName
        Return RetName
    End Function

    Private Function RevertOrgName(ByVal InNewFileName As String)
        Dim RetName As String
        Dim lSearchPos As Integer
        ' Keeps everything before the dot that NewName put ahead of ServiceName. Returns an empty
        ' string when ServiceName is not found.
        lSearchPos = InStr(InNewFileName, ServiceName)
        If lSearchPos > 0 Then
            ' In PCK001.CSV.AUServerNet03 the service name starts at position 12, so Mid takes 10
            ' characters and returns PCK001.CSV.
            RetName = Mid(InNewFileName, 1, lSearchPos - 2)
        Else
            RetName = ""
        End If
        Return RetName
    End Function

    Public Sub Write_Msg_Center(ByVal LogType As String, ByVal LogMsg As String, Optional ByVal LogUser As String = "")
        Try
            If connection.State = ConnectionState.Closed Then
                connection.Open()
            End If

            Dim cmd As New SqlCommand("msg_center_update", connection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@userid", sUserID)
            cmd.Parameters.AddWithValue("@msg", LogMsg)
            cmd.Parameters.AddWithValue("@ref", LogType)
            cmd.Parameters.AddWithValue("@maker", sUserID)
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Lists the files this service processed through interface_manual_workspace_msg_get and asks
    ''' auto_upload_movefile_determinant about each file still present. It then restores the file's
    ''' original name and moves it to UPLOADED when the return value is 0 or more, otherwise to
    ''' ERROR.
    ''' </summary>
    Private Sub MoveFile()
        Dim command As SqlCommand
        Dim rtn_value As Long
        Dim ln_rc As Long
        Dim FNList As ArrayList
        Dim FReader As SqlDataReader
        Dim lNewrtn_value As Long
        Dim lSearchPos As Long
        Dim ChkName As String
        Dim fName As String
        Dim sJobNo As String
        Dim Found As Boolean

        If connection.State = ConnectionState.Closed Then
            connection.Open()
        End If
        command = New SqlCommand("interface_manual_workspace_msg_get", connection)
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@userid", sUserID)
        Dim Sqlstatuslist As New ArrayList

        FNList = New ArrayList

        Try
            reader = command.ExecuteReader()
            ' Both lists are filled from the same row, so index i points to the same entry in
            ' each.
            While reader.Read()
                Sqlstatuslist.Add(reader("SQLstatus"))
                FNList.Add(reader("file_name"))
            End While
        Catch ex As Exception
            Dim l_msg As String = "Error in Stored Procedure - interface_manual_workspace_msg_get - movefile sub routine -- " & ex.Message
            Call Write_Msg_Center("UPLOAD", l_msg)
            Exit Sub
        End Try
        ' Closed before the loop because each iteration runs another reader on the same
        ' connection.
        reader.Close()
        Dim i As Long
        Dim psInFile As String

        For i = 0 To Sqlstatuslist.Count - 1 Step 1

            psInFile = FNList(i).ToString

            ' Rows whose file no longer exists are skipped.
            If My.Computer.FileSystem.FileExists(psInFile) = True Then

                command.Parameters.Clear()
                command.CommandText = "auto_upload_movefile_determinant"
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@userid", sUserID)
                command.Parameters.AddWithValue("@file_name", psInFile)
                ' Example: a returned 0 or 1 sends the file to UPLOADED, and -1 sends it to ERROR.
                command.Parameters.Add(New SqlParameter("RETURN_VALUE", SqlDbType.Int))
                command.Parameters("RETURN_VALUE").Direction = ParameterDirection.ReturnValue
                Try
                    reader = command.ExecuteReader()
                    If reader.HasRows Then
                        reader.Read()
                        ' SqlClient fills the return value only once the reader is closed.
                        reader.Close()
                        rtn_value = command.Parameters("RETURN_VALUE").Value
                    End If
                Catch ex As Exception
                    Dim l_msg As String = "Error from auto_upload_movefile_determinant -- " & ex.Message
                    Call Write_Msg_Center("UPLOAD", l_msg)
                    ' A failed determinant call leaves the file under its claimed name in DataDir
                    ' and moves on to the next row.
                    Continue For
                Finally
                    reader.Close()
                End Try

                Try
                    fName = My.Computer.FileSystem.GetName(psInFile)
                    ChkName = RevertOrgName(fName)
                    ' The rename comes before the move, so the file lands in the target folder
                    ' under its original name.
                    My.Computer.FileSystem.RenameFile(psInFile, ChkName)
                    ' The full path is rebuilt from DataDir because RenameFile only changes the
                    ' name.
                    psInFile = DataDir & ChkName
                Catch ex As FileNotFoundException
                    Dim l_msg As String = "Error FileNotFoundException -- " & ex.Message
                    Call Write_Msg_Center("UPLOAD", l_msg)
                    Continue For
                Catch ex As Exception
                    Dim l_msg As String = "Error from Renaming file (MoveFile)-- " & ex.Message
                    Call Write_Msg_Center("UPLOAD", l_msg)
                    Continue For
                End Try


                If rtn_value >= 0 Then
                    Call Move_File2(psInFile, DataUploadDir)
                    Trace("MoveFile2 - MoveFile2 to " & DataUploadDir & " for file : " & psInFile)

                Else
                    Call Move_File2(psInFile, DataErrorDir)
                    Trace("MoveFile2 - MoveFile2 to " & DataErrorDir & " for file : " & psInFile)

                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Moves SourceFile into DestDir under its own name. An existing file of that name is first
    ''' renamed to name_backupN with the lowest free N starting at 1: PCK001.CSV becomes
    ''' PCK001.CSV_backup1, or PCK001.CSV_backup2 if _backup1 is taken.
    ''' </summary>
    Private Sub Move_File2(ByVal SourceFile As String, ByVal DestDir As String)
        Dim Exist As Boolean
        Dim sTempFile As String
        Dim lTempCnt As Long
        Dim FNPart As String
        Dim DestFile As String
        Dim lFnLen As Long

        If My.Computer.FileSystem.FileExists(SourceFile) = False Then
            Trace("MoveFile2 - for SourceFile : " & SourceFile & " NOT exist")
            Exit Sub
        End If

        FNPart = My.Computer.FileSystem.GetName(SourceFile)
        DestFile = My.Computer.FileSystem.CombinePath(DestDir, FNPart)

        If My.Computer.FileSystem.FileExists(DestFile) Then
            Trace("MoveFile2 - for DestFile : " & DestFile & " exist")
            lTempCnt = 1
            Do
                ' Format with an empty format string gives the plain number, so the suffixes read
                ' 1, 2, 3.
                sTempFile = DestFile & "_backup" & Format(lTempCnt, "")
                Exist = My.Computer.FileSystem.FileExists(sTempFile)
                If Exist = True Then
                    lTempCnt = lTempCnt + 1
                End If
            Loop While Exist = True
            My.Computer.FileSystem.MoveFile(DestFile, sTempFile)
            Trace("MoveFile2 - from DestFile : " & DestFile & " to sTempFile : " & sTempFile)
        End If
        My.Computer.FileSystem.MoveFile(SourceFile, DestFile)
        Trace("MoveFile2 - from SourceFile : " & SourceFile & " to DestFile : " & DestFile)
    End Sub

    ''' <summary>
    ''' Returns 1 when DataDir is empty, missing, or a subfolder cannot be created, and 0 otherwise.
    ''' On Error Resume Next lets execution continue past failures, which is why each
    ''' CreateDirectory is followed by an Err.Number check.
    ''' </summary>
    Private Function Init_Dir() As Long
        Dim sSubName As String
        On Error Resume Next

        Trace("6.20 - b4 checking ERROR and UPLOADED folder")
        sSubName = "Init_Dir"

        '   check and create the Error folder if needed
        Init_Dir = 0
        If DataDir = "" Then
            Init_Dir = 1
            Exit Function
        End If

        ' A backslash is added unless DataDir already ends with one or with a drive colon:
        ' D:\Import becomes D:\Import\, while D: stays D:. Later paths are joined by plain
        ' concatenation.
        If Not Right(DataDir, 1) = "\" And Not Right(DataDir, 1) = ":" Then
            DataDir = DataDir + "\"
        End If

        If Not My.Computer.FileSystem.DirectoryExists(DataDir) Then
            Init_Dir = 1
            Exit Function
        End If

        ' Example: D:\Import\ gives D:\Import\UPLOADED\.
        DataUploadDir = DataDir & "UPLOADED\"
        If Not My.Computer.FileSystem.DirectoryExists(DataUploadDir) Then
            ' Clearing Err first makes Err.Number reflect only the CreateDirectory call.
            Err.Clear()
            My.Computer.FileSystem.CreateDirectory(DataUploadDir)
            If Err.Number > 0 Then
                Init_Dir = 1
                Exit Function
            End If
        End If

        DataErrorDir = DataDir & "ERROR\"
        If Not My.Computer.FileSystem.DirectoryExists(DataErrorDir) Then
            Err.Clear()
            My.Computer.FileSystem.CreateDirectory(DataErrorDir)
            If Err.Number > 0 Then
                Init_Dir = 1
                Exit Function
            End If
        End If

        Trace("6.21 - after checking ERROR and UPLOADED folder")

        Trace("6.25 - after run sp client_parameter_tbl_get and reader")

    End Function

    ''' <summary>
    ''' Builds the timer and sets the service name. sDebug is still empty at this point, so the
    ''' Trace call writes nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        Trace("start run New rountine")

        ' Add any initialization after the InitializeComponent() call

    End Sub

End Class
