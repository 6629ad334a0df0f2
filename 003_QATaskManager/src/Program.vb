Imports Mono.Unix
Imports Mono.Unix.Native
''' <summary>
''' Runs the task manager in a console until Enter, Ctrl+C or SIGTERM. Mono raises no
''' CancelKeyPress when stdin is redirected, so the signals are taken through UnixSignal, and Enter
''' raises SIGTERM. Enter is read from the raw input stream, because Mono's console reader would
''' take over SIGINT.
''' </summary>
Module Program
    Sub Main()
        Dim mgr As New clsQATaskManager()
        AddHandler mgr.EventLogged, Sub(dte As DateTime, str As String) Console.WriteLine(dte.ToString("yyyy-MM-dd HH:mm:ss") & "  " & str)
        Console.WriteLine(mgr.LocalDatabase)
        Dim signals() As UnixSignal = {New UnixSignal(Signum.SIGINT), New UnixSignal(Signum.SIGTERM)}
        mgr.StartTasks()
        If Not Console.IsInputRedirected Then
            Dim t As New Threading.Thread(Sub()
                                              Call New IO.StreamReader(Console.OpenStandardInput()).ReadLine()
                                              Stdlib.raise(Signum.SIGTERM)
                                          End Sub)
            t.IsBackground = True
            t.Start()
        End If
        UnixSignal.WaitAny(signals)
        mgr.StopTasks()
    End Sub
End Module
