' A stand-in for SQL Server: starts the TDS server by hand.
' dotnet run --project stubs/SqlServerStandIn -- <port> <scripts folder>
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServerStandIn <port> <scripts folder>")
            Return 2
        End If
        Using srv As New StandInServer(IO.Path.GetFullPath(args(1)))
            srv.Start(CInt(args(0)))
            Console.WriteLine("SqlServerStandIn listening on 127.0.0.1:" & srv.Port & " (Ctrl+C or end of input to stop)")
            Dim done As New Threading.ManualResetEvent(False)
            AddHandler Console.CancelKeyPress, Sub(s, e)
                                                   e.Cancel = True
                                                   done.Set()
                                               End Sub
            Dim t As New Threading.Thread(Sub()
                                              While Console.In.ReadLine() IsNot Nothing
                                              End While
                                              done.Set()
                                          End Sub) With {.IsBackground = True}
            t.Start()
            done.WaitOne()
        End Using
        Return 0
    End Function
End Module
