' Stand-in for SQL Server (a host program not rebuilt here): the command line program.
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>dotnet run --project stubs/SqlServer -- PORT FOLDER</summary>
Module Programa
    Sub Main(args As String())
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: SqlServer PORT [FOLDER]   (FOLDER holds one PROCEDURE.xml per procedure)")
            Environment.Exit(2)
        End If
        Using servidor As New ServidorSql(CInt(args(0)))
            If args.Length > 1 Then servidor.CarregarPasta(args(1))
            AddHandler servidor.ChamadaRecebida, Sub(c) Console.WriteLine(c.ToString())
            Console.WriteLine($"Stand-in SQL Server listening on 127.0.0.1:{servidor.Porta}")
            Dim fim As New ManualResetEventSlim()
            AddHandler Console.CancelKeyPress, Sub(o, e)
                                                   e.Cancel = True
                                                   fim.Set()
                                               End Sub
            Using PosixSignalRegistration.Create(PosixSignal.SIGTERM, Sub(ctx)
                                                                          ctx.Cancel = True
                                                                          fim.Set()
                                                                      End Sub)
                fim.Wait()
            End Using
        End Using
    End Sub
End Module
