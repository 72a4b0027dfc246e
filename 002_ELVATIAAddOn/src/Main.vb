' Starts the add-on from a connection string given as the first command-line argument. It then
' runs a message loop with no form. The loop ends on the add-on's ShutDown event, or when a
' five-second watchdog finds the client gone.
Imports SBOAddOn
Imports System.Windows.Forms

Module Main

    Private WithEvents objAddOn As ELVATIAAddOn
    Private WithEvents objTimer As Timer

    <STAThread>
    Public Sub Main()
        objTimer = New Timer()
        ' 5000 ms, so a lost client connection is noticed within about five seconds.
        objTimer.Interval = 5000

        Try
            ' With no arguments this index throws, and the Catch below shows that as an error.
            Dim connectionString As String = My.Application.CommandLineArgs(0)
            If connectionString = "" Then
                Throw New System.Exception("No Connection String was passed to the application")
            End If
            objAddOn = New ELVATIAAddOn(connectionString)
            objTimer.Start()

            ' With no main form, this loop runs until Application.Exit is called from the handlers
            ' below.
            Application.Run()

        Catch ex As System.Exception
            MessageBox.Show("Error occured in " & My.Application.Info.ProductName & "." & vbCrLf & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub objAddOn_ShutDown() Handles objAddOn.ShutDown
        Application.Exit()
    End Sub

    Private Sub objTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles objTimer.Tick
        ' Any failure while checking the client, including an exception, ends the process.
        Try
            If IsNothing(objAddOn) Then
                Application.Exit()
                Exit Sub
            End If
            If Not objAddOn.IsSBOAlive Then
                Application.Exit()
            End If
        Catch ex As System.Exception
            Application.Exit()
        End Try
    End Sub

End Module
