Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

' The engines named in containers.csv get their licence, and GetLicenseString counts them.
<Collection("Host")>
Public Class EngineContainerTests
    <Fact>
    Public Sub AnEngineInContainersCsvGetsTheDisabledLicenceAndIsCounted()
        Dim FreePort As New TcpListener(IPAddress.Loopback, 0)
        FreePort.Start()
        Dim Port As Integer = CType(FreePort.LocalEndpoint, IPEndPoint).Port
        FreePort.Stop()
        Dim ContainersCsv As String = Path.Combine(AppContext.BaseDirectory, "containers.csv")
        Dim StartInfo As New ProcessStartInfo("dotnet", Path.Combine(AppContext.BaseDirectory, "Engine.dll") & " " & Port) With {.RedirectStandardOutput = True}
        Using Engine As Process = Process.Start(StartInfo)
            Try
                Assert.StartsWith("Engine stand-in listening", Engine.StandardOutput.ReadLine())
                File.WriteAllText(ContainersCsv, "IP Address,Port" & vbLf & "127.0.0.1," & Port & vbLf)
                Dim Received = Task.Run(Function()
                                            Dim Line As String
                                            Do
                                                Line = Engine.StandardOutput.ReadLine()
                                            Loop Until Line Is Nothing OrElse Line.StartsWith("Licence received")
                                            Return Line
                                        End Function)
                Assert.True(Received.Wait(60000))
                Assert.Equal("Licence received: enabled False", Received.Result)
                WaitFor(Function() Send(Of String)(Connect(), 344, Nothing) = "1 / 0 Containers - Invalid License")

                File.WriteAllText(ContainersCsv, "IP Address,Port" & vbLf)
                WaitFor(Function() Send(Of String)(Connect(), 344, Nothing) = "0 / 0 Containers - Invalid License")
            Finally
                File.Delete(ContainersCsv)
                Engine.Kill()
            End Try
        End Using
    End Sub
End Class
