''' <summary>
''' Runs MSSQLBackup.exe under mono as a user does, against a stand-in server made in a fresh
''' folder, and checks the files that the backup and the restore leave on that server.
''' </summary>
Public Class BackupRestoreTests
	Implements IDisposable
	Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
	Private ReadOnly Server As String = Path.Combine(Root, "TEST")

	''' <summary>Makes the database Sales with these files in C:\Data; file i holds the text "file i".</summary>
	Private Sub MakeDatabase(ByVal names() As String)
		Directory.CreateDirectory(Path.Combine(Server, "C", "Data"))
		For i As Integer = 0 To names.Length - 1
			File.WriteAllText(Path.Combine(Server, "C", "Data", names(i)), "file " & i)
		Next
		File.WriteAllLines(Path.Combine(Server, "Sales.catalog"), names.Select(Function(name) "Sales_" & Path.GetFileNameWithoutExtension(name) & vbTab & "C:\Data\" & name))
	End Sub

	''' <summary>Runs the program and waits for it to close by itself; an error leaves a message box open.</summary>
	Private Sub Run(ByVal switches As String)
		Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MSSQLBackup.exe") & """ /s TEST /d Sales /f Sales.bak " & switches) With {.UseShellExecute = False}
		start.EnvironmentVariables("MSSQL_STANDIN_ROOT") = Root
		Using program As Process = Process.Start(start)
			If Not program.WaitForExit(60000) Then
				program.Kill()
				Assert.Fail("MSSQLBackup " & switches & " did not close by itself")
			End If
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
	<InlineData("", "C/Program Files/Microsoft SQL Server/MSSQL/Data", "Data.mdf Data2.mdf Log.ldf", "Sales.mdf Sales_1.mdf Sales.ldf")>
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
	End Sub

	<Fact>
	Public Sub BackupRunsBeforeTheRestoreInOneRun()
		MakeDatabase({"Data.mdf", "Log.ldf"})
		Run("/b /r /v 2008")
		AssertRestored("C/Data", {"Sales.mdf", "Sales.ldf"})
	End Sub
End Class
