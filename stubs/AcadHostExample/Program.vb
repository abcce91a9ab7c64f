' Stand-in for the CAD host (AutoCAD) program: starts the host with one new drawing, loads the plug-in and runs the command line on standard input. Not the real product.
Module Program
    ''' <summary>AcadHostExample &lt;plugin.dll&gt;: lines typed on standard input are host command-line input; QUIT or end of input ends.</summary>
    <STAThread>
    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: AcadHostExample <plugin.dll>")
            Return 2
        End If
        Dim session As AcadHost.HostSession = AcadHost.HostSession.Start()
        Try
            session.LoadPlugin(args(0))
        Catch ex As Exception
            Console.Error.WriteLine("Plug-in " & args(0) & " not loaded: " & ex.Message)
        End Try
        session.RunInteractive(Console.In)
        session.Terminate()
        Return 0
    End Function
End Module
