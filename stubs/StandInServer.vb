' Stand-in for SQL Server: one server in process, kept in plain files, that the stand-ins of its
' client libraries SMO and SQL-DMO share. It is not SQL Server and holds no real database engine.
Namespace SqlServerStandIn

	''' <summary>
	''' A file of a database: its logical name, its path on the server and, in a backup, its size in bytes.
	''' </summary>
	Friend Class DatabaseFile
		Public LogicalName As String
		Public PhysicalName As String
		Public Length As Long
	End Class

	''' <summary>
	''' A server named N is the folder N under the root that MSSQL_STANDIN_ROOT names, else under the
	''' folder servers beside the program. A database is its catalog file, N/database.catalog, with
	''' a line "logical name TAB server path" for each of its files, the primary data file first.
	''' </summary>
	Friend Class StandInServer
		Public ReadOnly Name As String
		Private ReadOnly Folder As String

		Public Sub New(ByVal name As String)
			Dim root As String = Environment.GetEnvironmentVariable("MSSQL_STANDIN_ROOT")
			If String.IsNullOrEmpty(root) Then root = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "servers")
			Folder = Path.Combine(root, name)
			If Not Directory.Exists(Folder) Then Throw New IOException("Cannot connect to server " & name & ": there is no such server.")
			Me.Name = name
		End Sub

		''' <summary>
		''' Maps a path on the server to this machine: C:\Data\Sales.mdf to N/C/Data/Sales.mdf and a
		''' relative name such as Sales.bak to N/Sales.bak.
		''' </summary>
		Public Function MapPath(ByVal serverPath As String) As String
			Dim local As String = Folder
			For Each part As String In serverPath.Replace(":", "").Split("\"c, "/"c)
				If part <> "" Then local = Path.Combine(local, part)
			Next
			Return local
		End Function

		''' <summary>The files of a database, or Nothing when the server has no such database.</summary>
		Public Function DatabaseFiles(ByVal database As String) As List(Of DatabaseFile)
			If Not File.Exists(Catalog(database)) Then Return Nothing
			Return File.ReadAllLines(Catalog(database)).Where(Function(line) line <> "").Select(Function(line) line.Split(vbTab)).Select(Function(p) New DatabaseFile With {
				.LogicalName = p(0), .PhysicalName = p(1)}).ToList()
		End Function

		''' <summary>
		''' Writes every file of the database, after a list of the files, into the backup file:
		''' overwriting it when initialize is set, else after the backups that it holds, of which a
		''' restore reads the first.
		''' </summary>
		Public Sub Backup(ByVal database As String, ByVal backupFile As String, ByVal initialize As Boolean, ByVal notification As Integer, ByVal report As Action(Of Integer))
			Dim files As List(Of DatabaseFile) = DatabaseFiles(database)
			If files Is Nothing Then Throw New IOException("Database " & database & " does not exist on server " & Name & ".")
			files.ForEach(Sub(f) f.Length = New FileInfo(MapPath(f.PhysicalName)).Length)
			Dim progress As New Progress(files.Sum(Function(f) f.Length), notification, report)
			Using writer As New BinaryWriter(Create(backupFile, If(initialize, FileMode.Create, FileMode.Append)))
				writer.Write(files.Count)
				For Each f As DatabaseFile In files
					writer.Write(f.LogicalName)
					writer.Write(f.PhysicalName)
					writer.Write(f.Length)
				Next
				For Each f As DatabaseFile In files
					Using source As FileStream = File.OpenRead(MapPath(f.PhysicalName))
						progress.Copy(source, writer.BaseStream, f.Length)
					End Using
				Next
			End Using
			report(100)
		End Sub

		''' <summary>The list of the files that a backup file holds.</summary>
		Public Function ReadFileList(ByVal backupFile As String) As List(Of DatabaseFile)
			Using reader As New BinaryReader(File.OpenRead(MapPath(backupFile)))
				Return ReadFileList(reader)
			End Using
		End Function

		Private Function ReadFileList(ByVal reader As BinaryReader) As List(Of DatabaseFile)
			Return Enumerable.Range(0, reader.ReadInt32()).Select(Function(i) New DatabaseFile With {
				.LogicalName = reader.ReadString(), .PhysicalName = reader.ReadString(), .Length = reader.ReadInt64()}).ToList()
		End Function

		''' <summary>
		''' Writes each file of the backup to the path that relocate gives for its logical name
		''' (matched without regard to case), else to its path in the backup, and rewrites the
		''' database's catalog to the new paths.
		''' </summary>
		Public Sub Restore(ByVal database As String, ByVal backupFile As String, ByVal relocate As Dictionary(Of String, String), ByVal notification As Integer, ByVal report As Action(Of Integer))
			Dim files As List(Of DatabaseFile)
			relocate = New Dictionary(Of String, String)(relocate, StringComparer.OrdinalIgnoreCase)
			Using reader As New BinaryReader(File.OpenRead(MapPath(backupFile)))
				files = ReadFileList(reader)
				Dim progress As New Progress(files.Sum(Function(f) f.Length), notification, report)
				For Each f As DatabaseFile In files
					If relocate.ContainsKey(f.LogicalName) Then f.PhysicalName = relocate(f.LogicalName)
					Using target As FileStream = Create(f.PhysicalName)
						progress.Copy(reader.BaseStream, target, f.Length)
					End Using
				Next
			End Using
			File.WriteAllLines(Catalog(database), files.Select(Function(f) f.LogicalName & vbTab & f.PhysicalName))
			report(100)
		End Sub

		Private Function Catalog(ByVal database As String) As String
			Return Path.Combine(Folder, database & ".catalog")
		End Function

		Private Function Create(ByVal serverPath As String, Optional ByVal mode As FileMode = FileMode.Create) As FileStream
			Dim local As String = MapPath(serverPath)
			Directory.CreateDirectory(Path.GetDirectoryName(local))
			Return New FileStream(local, mode)
		End Function
	End Class

	''' <summary>
	''' Copies bytes and reports the percent copied each time it passes a multiple of the
	''' notification step.
	''' </summary>
	Friend Class Progress
		Private ReadOnly Total As Long
		Private ReadOnly Notification As Integer
		Private ReadOnly Report As Action(Of Integer)
		Private Done As Long

		Public Sub New(ByVal total As Long, ByVal notification As Integer, ByVal report As Action(Of Integer))
			Me.Total = Math.Max(total, 1)
			Me.Notification = Math.Max(notification, 1)
			Me.Report = report
		End Sub

		Public Sub Copy(ByVal source As Stream, ByVal target As Stream, ByVal length As Long)
			Dim buffer(4095) As Byte
			Do While length > 0
				Dim count As Integer = source.Read(buffer, 0, CInt(Math.Min(length, buffer.Length)))
				If count = 0 Then Throw New EndOfStreamException("The backup file is cut short.")
				target.Write(buffer, 0, count)
				length -= count
				Dim before As Integer = CInt(Done * 100 \ Total)
				Done += count
				Dim percent As Integer = CInt(Done * 100 \ Total)
				If percent < 100 And percent \ Notification > before \ Notification Then Report(percent)
			Loop
		End Sub
	End Class

End Namespace
