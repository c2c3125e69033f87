' Stand-in for the AutoCAD program: AcadHost.exe <plugin.dll> [drawing.dwg] runs the plug-in's commands read from
' standard input (see stubs/AutoCAD/Host.vb for the command line).
Module AcadHostProgram
    Function Main(args As String()) As Integer
        If args.Length < 1 OrElse args.Length > 2 Then
            Console.Error.WriteLine("usage: AcadHost.exe <plugin.dll> [drawing.dwg]")
            Return 2
        End If
        Return AcadStandIn.Host.Run(args(0), If(args.Length > 1, args(1), Nothing), Console.In, Console.Out)
    End Function
End Module
