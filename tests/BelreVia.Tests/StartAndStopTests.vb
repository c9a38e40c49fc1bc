Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports BelreVia.ZENTATRA
Imports Xunit

' Job 1: start and stop. Outside the "Host" collection, so the port is free.
<Collection("Process")>
Public Class StartAndStopTests
    <Fact>
    Public Sub HostStartedAsMainStartsItAnswersGetVersionAndStopTCPStopsIt()
        Init()
        StartTCP()
        Try
            Dim Client As New ZENTATRAClient
            Client.Connect("127.0.0.1", HostPort)
            Assert.Equal(OPCSystemsVersionNumber, Send(Of Response_GetVersion_6)(Client, 300, 6).OASVersion)
        Finally
            StopTCP()
            RemoveHostFiles()
        End Try
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", HostPort))
    End Sub

    <Fact>
    Public Sub MainPrintsItsStartAnswersAndShutsDownOnSigterm()
        Dim StartInfo As New ProcessStartInfo("dotnet", Path.Combine(AppContext.BaseDirectory, "BelreVia.dll")) With {
            .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = AppContext.BaseDirectory}
        Using Host As Process = Process.Start(StartInfo)
            Try
                Host.BeginErrorReadLine()
                Assert.Equal("FENREVEL License Host Starting...", Host.StandardOutput.ReadLine())
                Assert.Equal("FENREVEL Host Started.", Host.StandardOutput.ReadLine())
                Dim Client As New ZENTATRAClient
                Client.Connect("127.0.0.1", HostPort)
                Assert.Equal(311, Send(Of Response_GetVersion_6)(Client, 300, 6).OASVersion)

                Process.Start("kill", "-TERM " & Host.Id).WaitForExit()
                Assert.True(Host.WaitForExit(20000))
                Assert.Equal("FENREVEL License Host Shutting Down..." & vbLf & "FENREVEL License Host Stopped.", Host.StandardOutput.ReadToEnd().Trim())
            Finally
                If Not Host.HasExited Then Host.Kill()
                RemoveHostFiles()
            End Try
        End Using
    End Sub
End Class
