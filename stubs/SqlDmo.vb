' Stand-in for SQL-DMO, SQL Server's COM client library: only the members that MSSQLBackup calls,
' working on the stand-in server of StandInServer.vb. Progress reaches the caller through
' connection points, as it does from COM.
Namespace SQLDMO

	<Guid("10021F09-E260-11CF-AE68-00AA004A34D5")>
	Public Interface BackupSink
		Sub PercentComplete(ByVal Message As String, ByVal Percent As Integer)
		Sub Complete(ByVal Message As String)
	End Interface

	<Guid("10023206-E260-11CF-AE68-00AA004A34D5")>
	Public Interface RestoreSink
		Sub PercentComplete(ByVal Message As String, ByVal Percent As Integer)
		Sub Complete(ByVal Message As String)
	End Interface

	Public Class SQLServer2Class
		Public LoginSecure As Boolean
		Public Login As String
		Public Password As String
		Friend Connection As StandInServer

		''' <summary>
		''' Login, Password and LoginSecure are ignored in this stub; SQL-DMO connects with them.
		''' </summary>
		Public Sub Connect(ByVal ServerName As String, ByVal Login As String, ByVal Password As String)
			Connection = New StandInServer(ServerName)
		End Sub

		Public Sub DisConnect()
			Connection = Nothing
		End Sub

		Public ReadOnly Property Name As String
			Get
				Return Connection.Name
			End Get
		End Property

		Public ReadOnly Property Databases As Databases
			Get
				Return New Databases(Connection)
			End Get
		End Property
	End Class

	Public Class Databases
		Private ReadOnly Connection As StandInServer

		Friend Sub New(ByVal connection As StandInServer)
			Me.Connection = connection
		End Sub

		''' <summary>The database of that name; a COMException when the server has none.</summary>
		Public Function Item(ByVal Name As String) As Database2
			If Connection.DatabaseFiles(Name) Is Nothing Then Throw New COMException("Database '" & Name & "' does not exist on server " & Connection.Name & ".")
			Return New Database2 With {.Name = Name}
		End Function
	End Class

	Public Class Database2
		Public Name As String
	End Class

	''' <summary>
	''' The connection point of a backup or a restore: it hands back a point only for the sink
	''' interface TSink, and keeps the sinks advised on it.
	''' </summary>
	Public MustInherit Class SinkConnectionPoint(Of TSink)
		Implements UCOMIConnectionPointContainer, UCOMIConnectionPoint
		Public Database As String
		Public Files As String
		Public PercentCompleteNotification As Integer
		Protected ReadOnly Sinks As New Dictionary(Of Integer, TSink)
		Private LastCookie As Integer

		Public Sub FindConnectionPoint(ByRef riid As Guid, ByRef ppCP As UCOMIConnectionPoint) Implements UCOMIConnectionPointContainer.FindConnectionPoint
			If riid <> GetType(TSink).GUID Then Throw New COMException("No connection point for " & riid.ToString(), &H80040200)
			ppCP = Me
		End Sub

		Public Sub Advise(ByVal pUnkSink As Object, ByRef pdwCookie As Integer) Implements UCOMIConnectionPoint.Advise
			LastCookie += 1
			Sinks.Add(LastCookie, CType(pUnkSink, TSink))
			pdwCookie = LastCookie
		End Sub

		Public Sub Unadvise(ByVal dwCookie As Integer) Implements UCOMIConnectionPoint.Unadvise
			Sinks.Remove(dwCookie)
		End Sub

		Public Sub EnumConnectionPoints(ByRef ppEnum As UCOMIEnumConnectionPoints) Implements UCOMIConnectionPointContainer.EnumConnectionPoints
			' SQL-DMO hands back an enumerator of its connection points here rather than throwing.
			Throw New NotSupportedException()
		End Sub

		Public Sub GetConnectionInterface(ByRef pIID As Guid) Implements UCOMIConnectionPoint.GetConnectionInterface
			pIID = GetType(TSink).GUID
		End Sub

		Public Sub GetConnectionPointContainer(ByRef ppCPC As UCOMIConnectionPointContainer) Implements UCOMIConnectionPoint.GetConnectionPointContainer
			ppCPC = Me
		End Sub

		Public Sub EnumConnections(ByRef ppEnum As UCOMIEnumConnections) Implements UCOMIConnectionPoint.EnumConnections
			Throw New NotSupportedException()
		End Sub
	End Class

	Public Class Backup2
		Inherits SinkConnectionPoint(Of BackupSink)
		Public Initialize As Boolean

		Public Sub SQLBackup(ByVal ServerObject As SQLServer2Class)
			' Files is taken as a single path here, whereas SQL-DMO accepts a bracketed,
			' comma-separated list of several backup files.
			ServerObject.Connection.Backup(Database, Files, Initialize, PercentCompleteNotification, Sub(percent) Sinks.Values.ToList().ForEach(Sub(sink) sink.PercentComplete(percent & " percent backed up.", percent)))
			Sinks.Values.ToList().ForEach(Sub(sink) sink.Complete("Backup of database " & Database & " complete."))
		End Sub
	End Class

	Public Class Restore2
		Inherits SinkConnectionPoint(Of RestoreSink)
		Public ReplaceDatabase As Boolean
		Public LastRestore As Boolean
		''' <summary>"[logical],[physical],[logical],[physical]..."</summary>
		Public RelocateFiles As String = ""

		''' <summary>The files in the backup: column 1 the logical name, column 2 the server path.</summary>
		Public Function ReadFileList(ByVal ServerObject As SQLServer2Class) As QueryResults
			Return New QueryResults(ServerObject.Connection.ReadFileList(Files))
		End Function

		Public Sub SQLRestore(ByVal ServerObject As SQLServer2Class)
			Dim names() As String = RelocateFiles.Split(","c)
			Dim relocate As New Dictionary(Of String, String)
			For i As Integer = 0 To names.Length - 2 Step 2
				relocate(names(i).Trim("["c, "]"c)) = names(i + 1).Trim("["c, "]"c)
			Next
			' ReplaceDatabase and LastRestore are never read here, so the restore always
			' overwrites and leaves the database ready; in SQL-DMO they set the REPLACE and
			' recovery options.
			ServerObject.Connection.Restore(Database, Files, relocate, PercentCompleteNotification, Sub(percent) Sinks.Values.ToList().ForEach(Sub(sink) sink.PercentComplete(percent & " percent restored.", percent)))
			Sinks.Values.ToList().ForEach(Sub(sink) sink.Complete("Restore of database " & Database & " complete."))
		End Sub
	End Class

	Public Class QueryResults
		Private ReadOnly Files As List(Of DatabaseFile)

		Friend Sub New(ByVal files As List(Of DatabaseFile))
			Me.Files = files
		End Sub

		Public ReadOnly Property Rows As Integer
			Get
				Return Files.Count
			End Get
		End Property

		''' <summary>Rows count from 1.</summary>
		Public Function GetColumnString(ByVal Row As Integer, ByVal Column As Integer) As String
			' Any column other than 1 gives the physical name in this stub, unlike SQL-DMO, whose
			' file list has further columns such as type, filegroup and size.
			Return If(Column = 1, Files(Row - 1).LogicalName, Files(Row - 1).PhysicalName)
		End Function
	End Class

End Namespace
