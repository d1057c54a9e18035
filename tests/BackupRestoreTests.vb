''' <summary>
''' Runs MSSQLBackup.exe under mono as a user does, against a stand-in server made in a fresh
''' folder, and checks the files that the backup and the restore leave on that server.
''' </summary>
Public Class BackupRestoreTests
	Implements IDisposable
	Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
	Private ReadOnly Server As String = Path.Combine(Root, "TEST")

	''' <summary>Makes the database Sales with these files in C:\Data, where master is too; file i holds the text "file i".</summary>
	Private Sub MakeDatabase(ByVal names() As String)
		Directory.CreateDirectory(Path.Combine(Server, "C", "Data"))
		File.WriteAllText(Path.Combine(Server, "master.catalog"), "master" & vbTab & "C:\Data\master.mdf")
		For i As Integer = 0 To names.Length - 1
			File.WriteAllText(Path.Combine(Server, "C", "Data", names(i)), "file " & i)
		Next
		File.WriteAllLines(Path.Combine(Server, "Sales.catalog"), names.Select(Function(name) "Sales_" & Path.GetFileNameWithoutExtension(name) & vbTab & "C:\Data\" & name))
	End Sub

	''' <summary>
	''' Runs the program and waits for it to close by itself, without a crash; an error leaves a
	''' message box open, which answerMessage answers with Enter.
	''' </summary>
	Private Sub Run(ByVal switches As String, Optional ByVal answerMessage As Boolean = False)
		Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MSSQLBackup.exe") & """ /s TEST /d Sales /f Sales.bak " & switches) With {.UseShellExecute = False}
		start.EnvironmentVariables("MSSQL_STANDIN_ROOT") = Root
		Using program As Process = Process.Start(start)
			For tries As Integer = 1 To If(answerMessage, 30, 0)
				If program.WaitForExit(2000) Then Exit For
				Process.Start("xdotool", "key Return").WaitForExit()
			Next
			If Not program.WaitForExit(60000) Then
				program.Kill()
				Assert.Fail("MSSQLBackup " & switches & " did not close by itself")
			End If
			Assert.Equal(0, program.ExitCode)
		End Using
	End Sub

	''' <summary>Checks that restoredNames, in folder on the server, hold the bytes of the database's files in turn.</summary>
	Private Sub AssertRestored(ByVal folder As String, ByVal restoredNames() As String)
		For i As Integer = 0 To restoredNames.Length - 1
			Assert.Equal("file " & i, File.ReadAllText(Path.Combine(Server, folder, restoredNames(i))))
		Next
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		If Directory.Exists(Root) Then Directory.Delete(Root, True)
	End Sub

	<Theory>
	<InlineData("", "C/Program Files/Microsoft SQL Server/MSSQL/Data", "Data.mdf Data2.mdf Log.ldf Data3.ndf", "Sales.mdf Sales_1.mdf Sales.ldf")>
	<InlineData("/v 2008", "C/Data", "Data.mdf Log.ldf", "Sales.mdf Sales.ldf")>
	<InlineData("/v 2012", "C/Data", "Data.mdf Log.ldf", "Sales.mdf Sales.ldf")>
	Public Sub RestoreBringsBackTheBackedUpBytesAtTheRelocatedPaths(ByVal version As String, ByVal folder As String, ByVal names As String, ByVal restoredNames As String)
		MakeDatabase(names.Split(" "c))
		Run("/b " & version)
		For Each name As String In names.Split(" "c)
			File.WriteAllText(Path.Combine(Server, "C", "Data", name), "changed")
		Next
		Run("/r " & version)
		AssertRestored(folder, restoredNames.Split(" "c))
		Run("/r /d NewSales " & version)
		AssertRestored(folder, restoredNames.Replace("Sales", "NewSales").Split(" "c))
	End Sub

	<Fact>
	Public Sub BackupRunsBeforeTheRestoreInOneRunAndReplacesAnEarlierBackup()
		MakeDatabase({"Old.mdf", "Old.ldf"})
		Run("/b")
		MakeDatabase({"Log.ldf", "Data.mdf"})
		Run("/b /r")
		AssertRestored("C/Program Files/Microsoft SQL Server/MSSQL/Data", {"Sales.ldf", "Sales.mdf"})
	End Sub

	<Theory>
	<InlineData("/v 2008")>
	<InlineData("/v 2012")>
	Public Sub RestoreFromAMissingFileShowsTheErrorAndCloses(ByVal version As String)
		MakeDatabase({"Data.mdf", "Log.ldf"})
		Run("/r " & version, True)
	End Sub
End Class
