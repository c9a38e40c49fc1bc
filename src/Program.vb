Module Program
    Private shuttingDown As Boolean = False
    Private m_Server As ZENTATRA.ZENTATRAServer

    Sub Main(args As String())
        ' Any startup or wait exception is printed and ends Main.
        Try
            Console.WriteLine("FENREVEL License Host Starting...")

            Init()
            StartTCP()

            Console.WriteLine("FENREVEL Host Started.")

            ConsoleHost.WaitForShutdown()

        Catch ex As Exception
            Console.WriteLine("Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The shuttingDown flag makes repeat calls do nothing. "Stopped" prints even if StopTCP
    ''' throws, and that exception is swallowed.
    ''' </summary>
    Public Sub DoShutdown()
        If shuttingDown = False Then

            Console.WriteLine("FENREVEL License Host Shutting Down...")
            shuttingDown = True
            Try
                StopTCP()


            Catch ex As Exception

            Finally
                Console.WriteLine("FENREVEL License Host Stopped.")
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Listens for the configuration program and the engines on the ZENTATRA port, 58729.
    ''' </summary>
    Sub StartTCP()
        m_Server = New ZENTATRA.ZENTATRAServer
        m_Server.StartListening()
    End Sub

    Sub StopTCP()
        m_ContainerTimer.Dispose()
        m_Server.StopListening()
    End Sub

End Module
