''' <summary>
''' Receives the progress of a SQL-DMO restore through its connection point and shows it in the
''' running window.
''' </summary>
Public Class RestoreSink
	Implements SQLDMO.RestoreSink

	Public Sub PercentComplete(ByVal Message As String, ByVal Percent As Integer) Implements SQLDMO.RestoreSink.PercentComplete
		Form1.OperationText.Text = Message
		Form1.ProgressBar.Value = Percent
		System.Windows.Forms.Application.DoEvents()
	End Sub

	Public Sub Complete(ByVal Message As String) Implements SQLDMO.RestoreSink.Complete
		Form1.OperationText.Text = Message
	End Sub

End Class
