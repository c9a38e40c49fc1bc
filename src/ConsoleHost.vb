Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Keeps the console host running until Ctrl+C or SIGTERM, then shuts it down.
''' </summary>
Module ConsoleHost
    ''' <summary>
    ''' Starts unset; either handler below sets it, which releases the single wait in
    ''' WaitForShutdown.
    ''' </summary>
    Private ReadOnly m_ShutdownRequested As New ManualResetEvent(False)

    Sub WaitForShutdown()
        AddHandler Console.CancelKeyPress,
            Sub(sender As Object, e As ConsoleCancelEventArgs)
                ' Cancelling stops Ctrl+C from ending the process at once, so the wait returns and
                ' DoShutdown runs.
                e.Cancel = True
                m_ShutdownRequested.Set()
            End Sub
        Using Registration As PosixSignalRegistration = PosixSignalRegistration.Create(PosixSignal.SIGTERM,
                Sub(context As PosixSignalContext)
                    ' Same for SIGTERM; this registration is live only inside the Using block.
                    context.Cancel = True
                    m_ShutdownRequested.Set()
                End Sub)
            m_ShutdownRequested.WaitOne()
        End Using
        DoShutdown()
    End Sub
End Module
