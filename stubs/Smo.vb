' Stand-in for SMO, the SQL Server Management Objects: only the members that MSSQLBackup calls,
' working on the stand-in server of StandInServer.vb.
Namespace Microsoft.SqlServer.Management.Smo

	Public Enum DeviceType
		File
	End Enum

	Public Enum BackupActionType
		Database
	End Enum

	Public Class Server
		Public ReadOnly ConnectionContext As ServerConnection

		Public Sub New(ByVal name As String)
			ConnectionContext = New ServerConnection(name)
		End Sub

		''' <summary>The database of that name, or Nothing when the server has none.</summary>
		Public ReadOnly Property Databases(ByVal name As String) As Database
			Get
				Dim files As List(Of DatabaseFile) = ConnectionContext.Connection.DatabaseFiles(name)
				If files Is Nothing Then Return Nothing
				Dim primary As String = files(0).PhysicalName
				Return New Database With {.PrimaryFilePath = primary.Substring(0, Math.Max(primary.LastIndexOf("\"c), 0))}
			End Get
		End Property

		''' <summary>The folder of the master database's primary file.</summary>
		Public ReadOnly Property MasterDBPath As String
			Get
				Return Databases("master").PrimaryFilePath
			End Get
		End Property
	End Class

	Public Class ServerConnection
		Public StatementTimeout As Integer
		Public ConnectTimeout As Integer
		Public LoginSecure As Boolean
		Public Login As String
		Public Password As String
		Friend Connection As StandInServer
		Private ReadOnly ServerName As String

		Public Sub New(ByVal serverName As String)
			Me.ServerName = serverName
		End Sub

		''' <summary>
		''' Connect here ignores Login, Password, LoginSecure and both timeouts, and only opens the
		''' named server folder, whereas SMO's ServerConnection logs in with them.
		''' </summary>
		Public Sub Connect()
			Connection = New StandInServer(ServerName)
		End Sub

		Public Sub Disconnect()
			Connection = Nothing
		End Sub
	End Class

	Public Class Database
		Public PrimaryFilePath As String
	End Class

	Public Class BackupDeviceList
		Inherits List(Of String)

		''' <summary>
		''' The device type is dropped in this stub, unlike SMO, which keeps it with the device
		''' name.
		''' </summary>
		Public Sub AddDevice(ByVal name As String, ByVal type As DeviceType)
			Add(name)
		End Sub
	End Class

	Public Class PercentCompleteEventArgs
		Inherits EventArgs
		Public ReadOnly Percent As Integer

		Public Sub New(ByVal percent As Integer)
			Me.Percent = percent
		End Sub
	End Class

	''' <summary>What a backup and a restore share: the device, the database and the progress event.</summary>
	Public MustInherit Class BackupRestoreBase
		Public ReadOnly Devices As New BackupDeviceList
		Public Database As String
		Public PercentCompleteNotification As Integer
		Public Event PercentComplete(ByVal sender As Object, ByVal e As PercentCompleteEventArgs)

		Protected Sub OnPercentComplete(ByVal percent As Integer)
			RaiseEvent PercentComplete(Me, New PercentCompleteEventArgs(percent))
		End Sub
	End Class

	Public Class Backup
		Inherits BackupRestoreBase
		Public Action As BackupActionType
		Public Initialize As Boolean

		''' <summary>
		''' Only Devices(0) is written and Action is never read, so every call is a full database
		''' backup; SMO writes to all listed devices and honours the action.
		''' </summary>
		Public Sub SqlBackup(ByVal srv As Server)
			srv.ConnectionContext.Connection.Backup(Database, Devices(0), Initialize, PercentCompleteNotification, AddressOf OnPercentComplete)
		End Sub
	End Class

	Public Class Restore
		Inherits BackupRestoreBase
		Public ReplaceDatabase As Boolean
		Public ReadOnly RelocateFiles As New List(Of RelocateFile)

		''' <summary>The files in the backup: columns LogicalName and PhysicalName.</summary>
		Public Function ReadFileList(ByVal srv As Server) As DataTable
			Dim table As New DataTable
			table.Columns.Add("LogicalName")
			table.Columns.Add("PhysicalName")
			For Each f As DatabaseFile In srv.ConnectionContext.Connection.ReadFileList(Devices(0))
				table.Rows.Add(f.LogicalName, f.PhysicalName)
			Next
			Return table
		End Function

		Public Sub SqlRestore(ByVal srv As Server)
			srv.ConnectionContext.Connection.Restore(Database, Devices(0), RelocateFiles.ToDictionary(Function(r) r.LogicalFileName, Function(r) r.PhysicalFileName), PercentCompleteNotification, AddressOf OnPercentComplete)
		End Sub
	End Class

	Public Class RelocateFile
		Public ReadOnly LogicalFileName As String
		Public ReadOnly PhysicalFileName As String

		Public Sub New(ByVal logicalFileName As String, ByVal physicalFileName As String)
			Me.LogicalFileName = logicalFileName
			Me.PhysicalFileName = physicalFileName
		End Sub
	End Class

End Namespace
