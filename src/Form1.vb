' Runs a SQL Server backup, a restore, or both, as chosen by command-line switches, shows progress
' in this form, and then closes it. When the form is first shown, Form1_Shown calls PerformBackup.
' PerformBackup parses the arguments into the private fields, reports any that are missing, and
' then picks a code path by ServerVersion: SQL-DMO with COM connection-point sinks for "2000", and
' SMO for "2008" and "2012". The SMO paths report progress through the four PercentComplete
' handlers, which update OperationText and ProgressBar. All the work runs on the UI thread, so
' each label change is followed by DoEvents to let the form repaint.
Imports Microsoft.SqlServer


Public Class Form1

	''' <summary>
	''' These fields are filled from the command line at the start of each PerformBackup call and
	''' read by the percent handlers for their labels.
	''' </summary>
	Private ServerName As String
	Private DatabaseName As String
	Private FileName As String
	Private BackingUp As Boolean
	Private Restoring As Boolean
	''' <summary>
	''' ServerVersion defaults to "2000". Only "2000", "2008" and "2012" select a code path; any
	''' other value runs neither backup nor restore, and no message is shown.
	''' </summary>
	Private ServerVersion As String

	''' <summary>
	''' Parses the arguments, validates them, runs the backup and then the restore if both /b and /r
	''' were given, and always closes the form at the end.
	''' </summary>
	Public Sub PerformBackup()
		Dim k As Integer
		Dim tokens() As String
		Dim mdfCount As Integer
		Dim ldfCount As Integer

		' The counters are shared by all three restore branches. Only one branch runs per call, so
		' each starts from zero and numbers the relocated files.
		mdfCount = 0
		ldfCount = 0

		ServerName = ""
		DatabaseName = ""
		FileName = ""
		ServerVersion = "2000"
		BackingUp = False
		Restoring = False

		' Splitting on single spaces means a value cannot contain a space. Doubled spaces yield
		' empty tokens, which Case "" ignores. Example: "/s srv /d Sales /f C:\x.bak /v 2008 /b"
		' sets ServerName=srv, DatabaseName=Sales, FileName=C:\x.bak, ServerVersion=2008 and
		' BackingUp=True.
		tokens = Split(Command(), " ")
		For k = LBound(tokens) To UBound(tokens)
			' Switches are matched case-insensitively. A switch that takes a value advances k past
			' its value token, so the loop's Next moves on to the following switch.
			Select Case LCase(tokens(k))
				Case "/f"
					' When the switch is the last token, k is not advanced. The test below then
					' runs on the switch itself, which begins with "/", so the field is left
					' unassigned.
					If k = UBound(tokens) Then
						MsgBox("Backup file name was not specified (/f)")
					Else
						k = k + 1
					End If
					' A value beginning with "-" or "/" is taken as another switch and rejected.
					' The field keeps its previous value, which is empty on a fresh call.
					If Strings.Left(tokens(k), 1) = "-" Or Strings.Left(tokens(k), 1) = "/" Then
						MsgBox("Invalid filename")
					Else
						FileName = tokens(k)
					End If
				Case "/s"
					If k = UBound(tokens) Then
						MsgBox("Server name was not specified (/s)")
					Else
						k = k + 1
					End If
					If Strings.Left(tokens(k), 1) = "-" Or Strings.Left(tokens(k), 1) = "/" Then
						MsgBox("Invalid server name")
					Else
						ServerName = tokens(k)
					End If
				Case "/d"
					If k = UBound(tokens) Then
						MsgBox("Database name was not specified (/d)")
					Else
						k = k + 1
					End If
					If Strings.Left(tokens(k), 1) = "-" Or Strings.Left(tokens(k), 1) = "/" Then
						MsgBox("Invalid database name")
					Else
						DatabaseName = tokens(k)
					End If
				Case "/v"
					If k = UBound(tokens) Then
						MsgBox("Version was not specified (/v)")
					Else
						k = k + 1
					End If
					If Strings.Left(tokens(k), 1) = "-" Or Strings.Left(tokens(k), 1) = "/" Then
						MsgBox("Invalid version number")
					Else
						ServerVersion = tokens(k)
					End If
				Case "/b"
					BackingUp = True
				Case "/r"
					Restoring = True
				Case ""
				Case Else
					MsgBox("Invalid argument: " & tokens(k))
			End Select
		Next k

		' The ElseIf chain reports only the first missing item. The blocks below repeat the checks
		' themselves, so nothing runs when an item is missing.
		If ServerName = "" Then
			MsgBox("Server name was not specified (/s)")
		ElseIf DatabaseName = "" Then
			MsgBox("Database name was not specified (/d)")
		ElseIf FileName = "" Then
			MsgBox("Backup file name was not specified (/f)")
		ElseIf Not BackingUp And Not Restoring Then
			MsgBox("Operation was not specified (/b for backup or /r for restore)")
		End If

		' The backup is tried before the restore. With both /b and /r, the database is backed up
		' to FileName and then restored from that same file.
		If ServerName <> "" And DatabaseName <> "" And FileName <> "" And BackingUp Then
			If ServerVersion = "2000" Then
				Try
					Me.Text = "Database Backup: " & DatabaseName
					System.Windows.Forms.Application.DoEvents()

					Dim s As New SQLDMO.SQLServer2Class
					Dim objBackup As New SQLDMO.Backup2
					Dim db As SQLDMO.Database2

					s.LoginSecure = False
					s.Connect(ServerName, "backup_user", "YOUR_PASSWORD")

					OperationText.Text = "Server: " & s.Name
					System.Windows.Forms.Application.DoEvents()

					db = s.Databases.Item(DatabaseName)

					OperationText.Text = "Database: " & db.Name
					System.Windows.Forms.Application.DoEvents()

					Dim CPContainer As System.Runtime.InteropServices.UCOMIConnectionPointContainer
					Dim CPoint As System.Runtime.InteropServices.UCOMIConnectionPoint
					Dim CPGuid As System.Guid
					Dim CPCookie As Integer
					Dim backupComplete As BackupSink

					' Casting the DMO Backup object to the COM connection-point container lets
					' BackupSink be attached to its events. The cookie from Advise is needed to
					' detach it with Unadvise once SQLBackup returns.
					CPContainer = objBackup
					backupComplete = New BackupSink()
					CPGuid = New System.Guid("10021F09-E260-11CF-AE68-00AA004A34D5")
					CPContainer.FindConnectionPoint(CPGuid, CPoint)
					CPoint.Advise(backupComplete, CPCookie)

					objBackup.Database = db.Name
					objBackup.Files = FileName
					' Initialize = True overwrites any backup sets already in the file instead of
					' appending a new one.
					objBackup.Initialize = True
					' A value of 1 asks for a progress notification at every percent.
					objBackup.PercentCompleteNotification = 1

					' SQLBackup blocks until the backup finishes. Progress arrives only through
					' the attached sink while it runs.
					objBackup.SQLBackup(s)

					CPoint.Unadvise(CPCookie)

					CPoint = Nothing
					CPContainer = Nothing
					backupComplete = Nothing

					s.DisConnect()

					objBackup = Nothing
					s = Nothing

				Catch ex As System.Runtime.InteropServices.COMException
					OperationText.Text = "Exception Error: " & ex.Message
					System.Windows.Forms.Application.DoEvents()
					MsgBox("Exception Error: " & ex.Message)
				Catch ex As Exception
					OperationText.Text = "Exception Error: " & ex.Message
					System.Windows.Forms.Application.DoEvents()
					MsgBox("Exception Error: " & ex.Message)
				End Try
			ElseIf ServerVersion = "2008" Then
				Try
					Me.Text = "Database Backup: " & DatabaseName
					System.Windows.Forms.Application.DoEvents()

					Dim s As Microsoft.SqlServer.Management.Smo.Server
					s = New Microsoft.SqlServer.Management.Smo.Server(ServerName)
					' Both timeouts are in seconds, which allows very long connects and backup
					' statements.
					s.ConnectionContext.StatementTimeout = 100000
					s.ConnectionContext.ConnectTimeout = 100000
					s.ConnectionContext.LoginSecure = False
					s.ConnectionContext.Login = "backup_user"
					s.ConnectionContext.Password = "YOUR_PASSWORD"
					s.ConnectionContext.Connect()
					Dim sqlBackup8 As New Microsoft.SqlServer.Management.Smo.Backup
					sqlBackup8.Devices.AddDevice(FileName, Microsoft.SqlServer.Management.Smo.DeviceType.File)
					sqlBackup8.Database = DatabaseName
					sqlBackup8.Action = Microsoft.SqlServer.Management.Smo.BackupActionType.Database
					sqlBackup8.Initialize = True
					sqlBackup8.PercentCompleteNotification = 1

					' This handler is what drives ProgressBar. It must be attached before
					' SqlBackup, because SqlBackup runs synchronously and raises its events during
					' the call.
					AddHandler sqlBackup8.PercentComplete, AddressOf PercentComplete2008Backup
					sqlBackup8.SqlBackup(s)

				Catch ex As Exception
					OperationText.Text = "Exception Error: " & ex.Message
					System.Windows.Forms.Application.DoEvents()
					MsgBox("Exception Error: " & ex.Message)
				End Try
			ElseIf ServerVersion = "2012" Then
				Try
					Me.Text = "Database Backup: " & DatabaseName
					System.Windows.Forms.Application.DoEvents()

					Dim s As Microsoft.SqlServer.Management.Smo.Server
					s = New Microsoft.SqlServer.Management.Smo.Server(ServerName)
					s.ConnectionContext.StatementTimeout = 100000
					s.ConnectionContext.ConnectTimeout = 100000
					s.ConnectionContext.LoginSecure = False
					s.ConnectionContext.Login = "backup_user"
					s.ConnectionContext.Password = "YOUR_PASSWORD"
					s.ConnectionContext.Connect()
					Dim sqlBackup12 As New Microsoft.SqlServer.Management.Smo.Backup
					sqlBackup12.Devices.AddDevice(FileName, Microsoft.SqlServer.Management.Smo.DeviceType.File)
					sqlBackup12.Database = DatabaseName
					sqlBackup12.Action = Microsoft.SqlServer.Management.Smo.BackupActionType.Database
					sqlBackup12.Initialize = True
					sqlBackup12.PercentCompleteNotification = 1

					' Same as the 2008 path, except that progress goes to
					' PercentComplete2012Backup.
					AddHandler sqlBackup12.PercentComplete, AddressOf PercentComplete2012Backup
					sqlBackup12.SqlBackup(s)

				Catch ex As Exception
					OperationText.Text = "Exception Error: " & ex.Message
					System.Windows.Forms.Application.DoEvents()
					MsgBox("Exception Error: " & ex.Message)
				End Try
			End If
		End If

		If ServerName <> "" And DatabaseName <> "" And FileName <> "" And Restoring Then
			If ServerVersion = "2000" Then
				Try
					Me.Text = "Database Restore: " & DatabaseName
					System.Windows.Forms.Application.DoEvents()

					Dim s As New SQLDMO.SQLServer2Class
					Dim objRestore As New SQLDMO.Restore2

					s.LoginSecure = False
					s.Login = "backup_user"
					s.Password = "YOUR_PASSWORD"
					' Login and Password are set on the object and are also passed again to
					' Connect.
					s.Connect(ServerName, "backup_user", "YOUR_PASSWORD")

					OperationText.Text = "Server: " & s.Name
					System.Windows.Forms.Application.DoEvents()

					OperationText.Text = "Database: " & DatabaseName
					System.Windows.Forms.Application.DoEvents()

					Dim CPContainer As System.Runtime.InteropServices.UCOMIConnectionPointContainer
					Dim CPoint As System.Runtime.InteropServices.UCOMIConnectionPoint
					Dim CPGuid As System.Guid
					Dim CPCookie As Integer
					Dim restoreComplete As RestoreSink

					CPContainer = objRestore
					restoreComplete = New RestoreSink()
					CPGuid = New System.Guid("10023206-E260-11CF-AE68-00AA004A34D5")
					CPContainer.FindConnectionPoint(CPGuid, CPoint)
					CPoint.Advise(restoreComplete, CPCookie)


					objRestore.Database = DatabaseName
					objRestore.Files = FileName
					objRestore.PercentCompleteNotification = 1
					' ReplaceDatabase overwrites an existing database with the same name.
					' LastRestore leaves the database recovered, so it does not wait for further
					' restores.
					objRestore.ReplaceDatabase = True
					objRestore.LastRestore = True

					Dim strDataFolder As String
					Dim strLogicalName As String
					Dim strRelocate As String
					Dim r As SQLDMO.QueryResults
					Dim strTemp As String

					' The 2000 path always relocates files into this fixed folder. It does not ask
					' the server where its data lives.
					strDataFolder = "C:\Program Files\Microsoft SQL Server\MSSQL\Data"
					strRelocate = ""

					' ReadFileList returns one row per file stored in the backup. Column 1 holds
					' the logical name and column 2 the physical path; indexes and rows start at
					' 1.
					r = objRestore.ReadFileList(s)

					For k = 1 To r.Rows

						' The test is on the upper-cased physical path, so ".mdf" matches in any
						' case, and a match anywhere in the path counts.
						strTemp = UCase$(r.GetColumnString(k, 2))

						If InStr(1, strTemp, ".MDF") > 0 Then ' mdf
							strTemp = strDataFolder & "\" & DatabaseName
							' The first data file gets the bare name and later ones get a suffix.
							' Example: with DatabaseName Sales and files A.MDF, B.LDF, C.MDF, the
							' targets are Sales.mdf, Sales.ldf and Sales_1.mdf.
							strTemp = strTemp & IIf(mdfCount = 0, ".mdf", "_" & CStr(mdfCount) & ".mdf")
							strLogicalName = Trim$(r.GetColumnString(k, 1))
							mdfCount = mdfCount + 1
						ElseIf InStr(1, strTemp, ".LDF") > 0 Then ' ldf
							strTemp = strDataFolder & "\" & DatabaseName
							strTemp = strTemp & IIf(ldfCount = 0, ".ldf", "_" & CStr(ldfCount) & ".ldf")
							strLogicalName = Trim$(r.GetColumnString(k, 1))
							ldfCount = ldfCount + 1
						Else
							' Files with neither extension, such as .ndf, get no relocation entry,
							' so the restore places them at the paths recorded in the backup.
							Continue For
						End If

						' Builds the relocation list as "[logical],[physical]," pairs, one pair
						' per .mdf or .ldf file.
						strRelocate = strRelocate & "[" & strLogicalName & "],[" & strTemp & "],"
					Next

					' Drops the trailing comma. If no .mdf or .ldf row was found, the string is
					' empty, the length argument is -1, and Mid$ throws an exception that the
					' general Catch reports.
					strRelocate = Mid$(strRelocate, 1, Len(strRelocate) - 1)
					objRestore.RelocateFiles = strRelocate

					objRestore.SQLRestore(s)

					CPoint.Unadvise(CPCookie)
					CPoint = Nothing
					CPContainer = Nothing
					restoreComplete = Nothing

					s.DisConnect()

					objRestore = Nothing
					s = Nothing

				Catch ex As System.Runtime.InteropServices.COMException
					OperationText.Text = "Exception Error: " & ex.Message
					System.Windows.Forms.Application.DoEvents()
					MsgBox("Exception Error: " & ex.Message)
				Catch ex As Exception
					OperationText.Text = "Exception Error: " & ex.Message
					System.Windows.Forms.Application.DoEvents()
					MsgBox("Exception Error: " & ex.Message)
				End Try
			ElseIf ServerVersion = "2008" Then
				Try
					Me.Text = "Database Restore: " & DatabaseName
					System.Windows.Forms.Application.DoEvents()

					Dim s As Microsoft.SqlServer.Management.Smo.Server
					s = New Microsoft.SqlServer.Management.Smo.Server(ServerName)
					s.ConnectionContext.StatementTimeout = 100000
					s.ConnectionContext.ConnectTimeout = 100000
					s.ConnectionContext.LoginSecure = False
					s.ConnectionContext.Login = "backup_user"
					s.ConnectionContext.Password = "YOUR_PASSWORD"
					s.ConnectionContext.Connect()

					Dim db As Microsoft.SqlServer.Management.Smo.Database
					db = s.Databases(DatabaseName)
					' The target folder comes from the database that already exists on the server. If
					' no database with that name exists, db is Nothing and the master database's
					' folder is used.
					Dim primaryPath As String = If(db Is Nothing, s.MasterDBPath, db.PrimaryFilePath)
					s.ConnectionContext.Disconnect()
					s.ConnectionContext.Connect()

					Dim sqlRestore8 As New Microsoft.SqlServer.Management.Smo.Restore
					sqlRestore8.Devices.AddDevice(FileName, Microsoft.SqlServer.Management.Smo.DeviceType.File)
					sqlRestore8.Database = DatabaseName

					sqlRestore8.ReplaceDatabase = True

					sqlRestore8.PercentCompleteNotification = 1
					AddHandler sqlRestore8.PercentComplete, AddressOf PercentComplete2008Restore

					' The SMO file list is a DataTable, and Select(Nothing) returns every row.
					' Data and log files are told apart by the PhysicalName extension, the same
					' way as in the 2000 path.
					Dim fileList As DataTable = sqlRestore8.ReadFileList(s)
					For Each rw As DataRow In fileList.Select(Nothing)
						' The logical name is passed upper-cased into RelocateFile.
						Dim logicalName As String = UCase$(rw("LogicalName").ToString)
						Dim physicalName As String = UCase$(rw("PhysicalName").ToString)
						If InStr(1, physicalName, ".MDF") > 0 Then
							' Targets follow the same numbering as the 2000 path but sit under
							' primaryPath. Rows with neither extension add no RelocateFile entry.
							sqlRestore8.RelocateFiles.Add(New Microsoft.SqlServer.Management.Smo.RelocateFile(logicalName, primaryPath & "\" & DatabaseName & IIf(mdfCount = 0, ".mdf", "_" & CStr(mdfCount) & ".mdf")))
							mdfCount = mdfCount + 1
						ElseIf InStr(1, physicalName, ".LDF") > 0 Then
							sqlRestore8.RelocateFiles.Add(New Microsoft.SqlServer.Management.Smo.RelocateFile(logicalName, primaryPath & "\" & DatabaseName & IIf(ldfCount = 0, ".ldf", "_" & CStr(ldfCount) & ".ldf")))
							ldfCount = ldfCount + 1
						End If
					Next

					sqlRestore8.SqlRestore(s)

				Catch ex As Exception
					OperationText.Text = "Exception Error: " & ex.Message
					System.Windows.Forms.Application.DoEvents()
					MsgBox("Exception Error: " & ex.Message)
				End Try
			ElseIf ServerVersion = "2012" Then
				Try
					Me.Text = "Database Restore: " & DatabaseName
					System.Windows.Forms.Application.DoEvents()

					Dim s As Microsoft.SqlServer.Management.Smo.Server
					s = New Microsoft.SqlServer.Management.Smo.Server(ServerName)
					s.ConnectionContext.StatementTimeout = 100000
					s.ConnectionContext.ConnectTimeout = 100000
					s.ConnectionContext.LoginSecure = False
					s.ConnectionContext.Login = "backup_user"
					s.ConnectionContext.Password = "YOUR_PASSWORD"
					s.ConnectionContext.Connect()

					Dim db As Microsoft.SqlServer.Management.Smo.Database
					db = s.Databases(DatabaseName)
					' Same folder choice as the 2008 path: the existing database's primary file
					' folder, or the master database's folder if there is no such database.
					Dim primaryPath As String = If(db Is Nothing, s.MasterDBPath, db.PrimaryFilePath)
					s.ConnectionContext.Disconnect()
					s.ConnectionContext.Connect()

					Dim sqlRestore12 As New Microsoft.SqlServer.Management.Smo.Restore
					sqlRestore12.Devices.AddDevice(FileName, Microsoft.SqlServer.Management.Smo.DeviceType.File)
					sqlRestore12.Database = DatabaseName

					sqlRestore12.ReplaceDatabase = True

					sqlRestore12.PercentCompleteNotification = 1
					' Progress goes to PercentComplete2012Restore. The rest of this branch is the
					' same as the 2008 restore.
					AddHandler sqlRestore12.PercentComplete, AddressOf PercentComplete2012Restore

					Dim fileList As DataTable = sqlRestore12.ReadFileList(s)
					For Each rw As DataRow In fileList.Select(Nothing)
						Dim logicalName As String = UCase$(rw("LogicalName").ToString)
						Dim physicalName As String = UCase$(rw("PhysicalName").ToString)
						If InStr(1, physicalName, ".MDF") > 0 Then
							sqlRestore12.RelocateFiles.Add(New Microsoft.SqlServer.Management.Smo.RelocateFile(logicalName, primaryPath & "\" & DatabaseName & IIf(mdfCount = 0, ".mdf", "_" & CStr(mdfCount) & ".mdf")))
							mdfCount = mdfCount + 1
						ElseIf InStr(1, physicalName, ".LDF") > 0 Then
							sqlRestore12.RelocateFiles.Add(New Microsoft.SqlServer.Management.Smo.RelocateFile(logicalName, primaryPath & "\" & DatabaseName & IIf(ldfCount = 0, ".ldf", "_" & CStr(ldfCount) & ".ldf")))
							ldfCount = ldfCount + 1
						End If
					Next

					sqlRestore12.SqlRestore(s)

				Catch ex As Exception
					OperationText.Text = "Exception Error: " & ex.Message
					System.Windows.Forms.Application.DoEvents()
					MsgBox("Exception Error: " & ex.Message)
				End Try
			End If
		End If


		' Runs whether the operations succeeded, failed or were skipped. Errors have already been
		' shown in a message box, because MsgBox blocks until it is dismissed.
		Me.Close()
	End Sub

	''' <summary>
	''' Starting from Shown rather than Load means the form and its controls are visible before the
	''' blocking work begins.
	''' </summary>
	Private Sub Form1_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
		PerformBackup()
	End Sub

	''' <summary>
	''' Called for each percent step of an SMO backup. e.Percent goes straight into
	''' ProgressBar.Value, and DoEvents repaints the form while SqlBackup still holds the UI thread.
	''' </summary>
	Public Sub PercentComplete2008Backup(ByVal sender As Object, ByVal e As Microsoft.SqlServer.Management.Smo.PercentCompleteEventArgs)

		OperationText.Text = "Backup " & DatabaseName & " " & e.Percent.ToString & "%"
		ProgressBar.Value = e.Percent
		System.Windows.Forms.Application.DoEvents()
	End Sub

	''' <summary>
	''' Same as the backup handler, but the label reads "Restore".
	''' </summary>
	Public Sub PercentComplete2008Restore(ByVal sender As Object, ByVal e As Microsoft.SqlServer.Management.Smo.PercentCompleteEventArgs)

		OperationText.Text = "Restore " & DatabaseName & " " & e.Percent.ToString & "%"
		ProgressBar.Value = e.Percent
		System.Windows.Forms.Application.DoEvents()
	End Sub

	Public Sub PercentComplete2012Backup(ByVal sender As Object, ByVal e As Microsoft.SqlServer.Management.Smo.PercentCompleteEventArgs)

		OperationText.Text = "Backup " & DatabaseName & " " & e.Percent.ToString & "%"
		ProgressBar.Value = e.Percent
		System.Windows.Forms.Application.DoEvents()
	End Sub

	Public Sub PercentComplete2012Restore(ByVal sender As Object, ByVal e As Microsoft.SqlServer.Management.Smo.PercentCompleteEventArgs)

		OperationText.Text = "Restore " & DatabaseName & " " & e.Percent.ToString & "%"
		ProgressBar.Value = e.Percent
		System.Windows.Forms.Application.DoEvents()
	End Sub

End Class
