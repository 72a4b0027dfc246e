Imports System.Windows.Forms

''' <summary>
''' Starts the example add-on on the connection string the client passes (here a session file of the client
''' stand-in) and ends when the client shuts down.
''' </summary>
Module Main

    Private WithEvents objAddOn As ExampleAddOn

    <STAThread>
    Public Sub Main()
        Try
            objAddOn = New ExampleAddOn(My.Application.CommandLineArgs(0))
            Application.Run()
        Catch ex As System.Exception
            Say("error: " & ex.Message)
        End Try
    End Sub

    Private Sub objAddOn_ShutDown() Handles objAddOn.ShutDown
        Application.Exit()
    End Sub

    ''' <summary>Prints what a call of the framework library returned.</summary>
    Friend Sub Say(ByVal Text As String)
        Console.WriteLine("[example] " & Text)
    End Sub

End Module
