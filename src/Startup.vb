''' <summary>
''' Entry point that runs MainForm as the main window on a single-threaded apartment thread.
''' </summary>
Public Class Startup
	#Region "Constructors and Destructors"
#End Region

	#Region "Public Methods"
    <STAThread()> _
    Public Shared Sub Main()
        Dim startForm As New MainForm
        Application.Run( startForm )
    End Sub
#End Region

End Class
