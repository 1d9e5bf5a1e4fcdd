' Stands in for SQL Server Management Objects (SMO), namespace Microsoft.SqlServer.Management.Smo:
' backup, restore and verify, sent as BACKUP / RESTORE statements. The served SMO package cannot be
' used here: 181.x's ServerConnection takes a Microsoft.Data.SqlClient connection while the code hands
' it a System.Data.SqlClient one, and that client needs a Windows-only native library on .NET
' Framework; 161.x does not restore. Only the members the library calls.
Namespace Microsoft.SqlServer.Management.Smo

    Public Enum BackupActionType
        Database = 0
        Files = 1
        Log = 2
    End Enum

    Public Enum RestoreActionType
        Database = 0
        Log = 4
    End Enum

    ''' <summary>NoTruncate backs up the log WITH NO_TRUNCATE.</summary>
    Public Enum BackupTruncateLogType
        NoTruncate = 1
        Truncate = 2
    End Enum

    Public Enum BackupCompressionOptions
        [Default] = 0
        [On] = 1
        Off = 2
    End Enum

    Public Enum DeviceType
        File = 2
    End Enum

    Public Class BackupDeviceItem
        Public ReadOnly Property Name As String
        Public ReadOnly Property DeviceType As DeviceType

        Public Sub New(name As String, deviceType As DeviceType)
            Me.Name = name
            Me.DeviceType = deviceType
        End Sub
    End Class

    Public Class RelocateFile
        Public ReadOnly Property LogicalFileName As String
        Public ReadOnly Property PhysicalFileName As String

        Public Sub New(logicalFileName As String, physicalFileName As String)
            Me.LogicalFileName = logicalFileName
            Me.PhysicalFileName = physicalFileName
        End Sub
    End Class

    Public Class PercentCompleteEventArgs
        Inherits EventArgs
        Public ReadOnly Property Message As String
        Public ReadOnly Property Percent As Integer

        Public Sub New(message As String, percent As Integer)
            Me.Message = message
            Me.Percent = percent
        End Sub
    End Class

    Public MustInherit Class BackupRestoreBase
        Public Property Database As String
        Public ReadOnly Property Devices As New List(Of BackupDeviceItem)
        Public Property NoRewind As Boolean
        Public Property UnloadTapeAfter As Boolean
        ''' <summary>STATS = n: the server reports every n percent; 0 leaves STATS out.</summary>
        Public Property PercentCompleteNotification As Integer = 10
        ''' <summary>Raised for each "n percent processed." message of the server.</summary>
        Public Event PercentComplete As EventHandler(Of PercentCompleteEventArgs)

        ''' <summary>The T-SQL that SqlBackup / SqlRestore sends.</summary>
        Public MustOverride Function Script(srv As Server) As String

        Protected Function DevicesSql() As String
            Return String.Join(", ", Devices.Select(Function(d) "DISK = " & L(d.Name)))
        End Function

        ''' <summary>NOREWIND, UNLOAD/NOUNLOAD.</summary>
        Protected Function TapeOptions() As String()
            Return If(NoRewind, {"NOREWIND"}, {}).Concat({If(UnloadTapeAfter, "UNLOAD", "NOUNLOAD")}).ToArray()
        End Function

        Protected Function StatsOption() As String()
            Return If(PercentCompleteNotification > 0, {"STATS = " & PercentCompleteNotification}, {})
        End Function

        ''' <summary>Runs the script and forwards the server's progress messages as PercentComplete.</summary>
        Protected Sub Run(srv As Server)
            Dim c As SqlCommand = srv.ConnectionContext.Cmd(Script(srv))
            Dim h As SqlInfoMessageEventHandler = AddressOf OnInfoMessage
            AddHandler c.Connection.InfoMessage, h
            Try
                c.ExecuteNonQuery()
            Finally
                RemoveHandler c.Connection.InfoMessage, h
            End Try
        End Sub

        Private Sub OnInfoMessage(sender As Object, e As SqlInfoMessageEventArgs)
            For Each er As SqlError In e.Errors
                Dim m As Match = Regex.Match(er.Message, "^(\d+) percent processed")
                If m.Success Then RaiseEvent PercentComplete(Me, New PercentCompleteEventArgs(er.Message, CInt(m.Groups(1).Value)))
            Next
        End Sub
    End Class

    Public Class Backup
        Inherits BackupRestoreBase
        Public Property Action As BackupActionType
        ''' <summary>Differential backup.</summary>
        Public Property Incremental As Boolean
        Public Property LogTruncation As BackupTruncateLogType = BackupTruncateLogType.Truncate
        Public Property CopyOnly As Boolean
        ''' <summary>True: INIT (overwrite the file's backup sets), False: NOINIT (append).</summary>
        Public Property Initialize As Boolean
        Public Property FormatMedia As Boolean
        Public Property SkipTapeHeader As Boolean
        Public Property CompressionOption As BackupCompressionOptions
        ''' <summary>Written when 0 or above.</summary>
        Public Property RetainDays As Integer = -1
        Public Property BackupSetName As String
        Public Property BackupSetDescription As String
        Public Property MediaName As String
        Public Property MediaDescription As String

        Public Overrides Function Script(srv As Server) As String
            If Action = BackupActionType.Files Then Throw New NotSupportedException("BackupActionType.Files")
            Dim o As New List(Of String)
            If Action = BackupActionType.Database AndAlso Incremental Then o.Add("DIFFERENTIAL")
            If CopyOnly Then o.Add("COPY_ONLY")
            If Action = BackupActionType.Log AndAlso LogTruncation = BackupTruncateLogType.NoTruncate Then o.Add("NO_TRUNCATE")
            o.Add(If(Initialize, "INIT", "NOINIT"))
            If FormatMedia Then o.Add("FORMAT")
            If SkipTapeHeader Then o.Add("SKIP")
            o.AddRange(TapeOptions())
            If CompressionOption <> BackupCompressionOptions.Default Then o.Add(If(CompressionOption = BackupCompressionOptions.On, "COMPRESSION", "NO_COMPRESSION"))
            If RetainDays >= 0 Then o.Add("RETAINDAYS = " & RetainDays)
            If Not String.IsNullOrEmpty(BackupSetName) Then o.Add("NAME = " & L(BackupSetName))
            If Not String.IsNullOrEmpty(BackupSetDescription) Then o.Add("DESCRIPTION = " & L(BackupSetDescription))
            If Not String.IsNullOrEmpty(MediaName) Then o.Add("MEDIANAME = " & L(MediaName))
            If Not String.IsNullOrEmpty(MediaDescription) Then o.Add("MEDIADESCRIPTION = " & L(MediaDescription))
            o.AddRange(StatsOption())
            Return "BACKUP " & If(Action = BackupActionType.Log, "LOG ", "DATABASE ") & Q(Database) & " TO " & DevicesSql() & " WITH " & String.Join(", ", o)
        End Function

        Public Sub SqlBackup(srv As Server)
            Run(srv)
        End Sub
    End Class

    Public Class Restore
        Inherits BackupRestoreBase
        Public Property Action As RestoreActionType
        ''' <summary>1-based position of the backup set in the file.</summary>
        Public Property FileNumber As Integer = 1
        Public Property ReplaceDatabase As Boolean
        Public ReadOnly Property RelocateFiles As New List(Of RelocateFile)

        Public Overrides Function Script(srv As Server) As String
            Dim o As New List(Of String) From {"FILE = " & FileNumber}
            o.AddRange(RelocateFiles.Select(Function(f) "MOVE " & L(f.LogicalFileName) & " TO " & L(f.PhysicalFileName)))
            If ReplaceDatabase Then o.Add("REPLACE")
            o.AddRange(TapeOptions())
            o.AddRange(StatsOption())
            Return "RESTORE " & If(Action = RestoreActionType.Log, "LOG ", "DATABASE ") & Q(Database) & " FROM " & DevicesSql() & " WITH " & String.Join(", ", o)
        End Function

        Public Sub SqlRestore(srv As Server)
            Run(srv)
        End Sub

        ''' <summary>RESTORE HEADERONLY: one row per backup set on the devices, with its Position.</summary>
        Public Function ReadBackupHeader(srv As Server) As DataTable
            Return srv.ConnectionContext.Table("RESTORE HEADERONLY FROM " & DevicesSql())
        End Function

        ''' <summary>RESTORE VERIFYONLY of the backup set FileNumber; False when the server raises an error.</summary>
        Public Function SqlVerify(srv As Server) As Boolean
            Try
                srv.ConnectionContext.Cmd("RESTORE VERIFYONLY FROM " & DevicesSql() & " WITH FILE = " & FileNumber).ExecuteNonQuery()
                Return True
            Catch ex As SqlException
                Return False
            End Try
        End Function
    End Class
End Namespace
