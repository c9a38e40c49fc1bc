Imports System.IO
Imports Newtonsoft.Json.Linq

Public Class Container
    Private _id As String
    Private _status As String
    Private _ports As List(Of ContainerPort)
    Private _info As JObject
    Private _name As String
    Private _IPAddress As String

    Public ReadOnly Property id() As String
        Get
            Return _id
        End Get
    End Property
    Public ReadOnly Property status() As String
        Get
            Return _status
        End Get
    End Property
    Public ReadOnly Property ports() As List(Of ContainerPort)
        Get
            Return _ports
        End Get
    End Property
    Public ReadOnly Property info() As JObject
        Get
            Return _info
        End Get
    End Property
    Public ReadOnly Property name() As String
        Get
            Return _name
        End Get
    End Property
    Public ReadOnly Property IPAddress() As String
        Get
            Return _IPAddress
        End Get
    End Property
    ''' <summary>
    ''' Builds from one element of docker inspect output. A Nothing info leaves every field Nothing.
    ''' A missing Id, Name or State key throws NullReferenceException, so callers must catch.
    ''' </summary>
    Sub New(info As JObject)
        _info = info

        If info IsNot Nothing Then
            _id = info("Id").ToString
            _name = info("Name").ToString
            _status = info("State")("Status").ToString

            Dim portsObject As JObject = CType(info("NetworkSettings")("Ports"), JObject)
            Dim containerExposedPortsList As List(Of String) = portsObject.Properties().[Select](Function(p) p.Name).ToList()

            _ports = New List(Of ContainerPort)
            _IPAddress = CType(info("NetworkSettings")("IPAddress"), String)
            ' An empty or null top-level address falls back to the address on the "nat" network.
            ' If that network is absent, the lookup throws and the address keeps its empty value.
            If _IPAddress = "" Then
                Try
                    _IPAddress = CType(info("NetworkSettings")("Networks")("nat")("IPAddress"), String)
                Catch ex As Exception
                End Try
            End If

            ' Each key is a port spec such as "80/tcp". Its value, the host binding array, is
            ' passed on as JSON text and may be empty.
            For Each port As String In containerExposedPortsList
                Dim portStr As String = portsObject(port).ToString
                Dim newPort As New ContainerPort(port, portStr)
                _ports.Add(newPort)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a container from a CSV row with a single port. newPortString must parse as an
    ''' integer, or ContainerPort throws.
    ''' </summary>
    Sub New(newId As String, newStatus As String, newPortString As String, newName As String, newIPAddress As String)
        _id = newId
        _name = newName
        _status = newStatus

        _ports = New List(Of ContainerPort)
        _IPAddress = newIPAddress

        Dim newPort As New ContainerPort(newPortString)
        _ports.Add(newPort)
    End Sub

    ''' <summary>
    ''' Lists running engine containers. When containers.csv is next to the executable, it is the
    ''' only source and Docker is not queried. Returns an empty list when nothing matches and
    ''' Nothing on any unhandled error.
    ''' </summary>
    Shared Function RunningContainers() As List(Of Container)
        Dim [Step] As Integer = 0

        Try
            Dim ContainerStatusFile = AppDomain.CurrentDomain.BaseDirectory & "containers.csv"

            Dim newList As New List(Of Container)

            If File.Exists(ContainerStatusFile) Then

                Dim FileReader As StreamReader = Nothing
                Try
                    FileReader = New StreamReader(ContainerStatusFile)
                    Dim FileLine As String = FileReader.ReadLine()

                    ' Column positions come from the header line, matched case-insensitively, so
                    ' the columns may be in any order. -1 means not found. An empty file leaves
                    ' FileLine Nothing, so Split throws into the catch below.
                    Dim IpAddressFileColumn As Integer = -1
                    Dim PortFileColumn As Integer = -1
                    Dim FileColumnIndex As Integer = -1

                    For Each FileColumn As String In FileLine.Split(",")
                        FileColumnIndex = FileColumnIndex + 1
                        If FileColumn.ToLower = "ip address" Then
                            IpAddressFileColumn = FileColumnIndex
                        End If
                        If FileColumn.ToLower = "port" Then
                            PortFileColumn = FileColumnIndex
                        End If
                    Next

                    ' Unless both columns are found, no rows are read and the list stays empty.
                    If IpAddressFileColumn > -1 And PortFileColumn > -1 Then

                        ' The header is already consumed, so each pass reads the next row. The
                        ' loop ends once ReadLine returns Nothing.
                        While FileLine IsNot Nothing
                            FileLine = FileReader.ReadLine

                            If FileLine IsNot Nothing AndAlso FileLine.Length > 0 Then

                                Dim ColumnDelimitedArray() As String = FileLine.Split(",")

                                ' Rows without the IP address or port field are skipped.
                                If ColumnDelimitedArray.Length > Math.Max(IpAddressFileColumn, PortFileColumn) Then

                                    Dim IpAddressValue As String = ColumnDelimitedArray(IpAddressFileColumn)

                                    Dim Port As String = ColumnDelimitedArray(PortFileColumn)

                                    Dim newContainer As Container = New Container(IpAddressValue & ":" & Port, "running", Port, IpAddressValue & ":" & Port, IpAddressValue)

                                    newList.Add(newContainer)

                                End If

                            End If

                        End While

                    End If

                    ' m_SystemError04 remembers a read failure, so the success message is logged
                    ' only on the first good read after an error.
                    If m_SystemError04 = True Then
                        m_SystemError04 = False
                        LogSystemError(0, False, "Container", "Status", "Processing", 4, "Reading " & ContainerStatusFile & " success", False, False, "")
                    End If
                Catch ex As Exception
                    m_SystemError04 = True
                    LogSystemError(0, True, "Container", "Status", "Processing", 4, "Error in reading " & ContainerStatusFile & " Exception: " & ex.Message, False, False, "")
                End Try
                ' Closes the reader whether or not reading failed.
                If FileReader IsNot Nothing Then FileReader.Close()
            Else
                ' [Step] records progress so the outer error log shows where processing stopped.
                [Step] = 1
                Dim result As String() = readCommandLines("docker", "ps")

                [Step] = 2
                [Step] = 3
                ' The first line is the header, so more than one line means at least one
                ' container.
                If result.Length > 1 Then
                    [Step] = 4
                    Dim dockerInspectCommand As String = ""
                    For Each Line As String In result
                        [Step] = 5
                        If Not Line.StartsWith("CONTAINER ID") Then

                            [Step] = 6
                            ' The first field of each row is the container ID. IDs are joined with
                            ' spaces so that one docker inspect call covers all of them: " abc
                            ' def" becomes "inspect abc def".
                            Dim lineArray As String() = Line.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

                            [Step] = 7
                            Dim ContainerID As String = lineArray(0)

                            [Step] = 8
                            dockerInspectCommand = dockerInspectCommand & " " & ContainerID

                        End If
                    Next

                    [Step] = 9
                    If dockerInspectCommand <> "" Then

                        [Step] = 10
                        Dim jsonText As String = readCommandText("docker", "inspect" & dockerInspectCommand)

                        [Step] = 11
                        ' Inspect returns a JSON array with one object per ID.
                        Dim infoArray As JArray = JArray.Parse(jsonText)

                        [Step] = 12
                        For Each infoToken As JToken In infoArray

                            Dim InfoObject As JObject = CType(infoToken, JObject)
                            ' A malformed entry is skipped without logging, so one bad container
                            ' does not stop the rest.
                            Try
                                Dim newContainer As Container
                                [Step] = 13

                                newContainer = New Container(InfoObject)

                                [Step] = 140

                                ' Only an array Entrypoint with an element containing
                                ' "FENREVELEngine" matches. A string or JSON null Entrypoint never
                                ' matches.
                                Dim EntryPoint As JToken = newContainer.info("Config")("Entrypoint")
                                [Step] = 20
                                Dim IsFENREVELContainer As Boolean = False

                                If EntryPoint IsNot Nothing Then

                                    [Step] = 21

                                    If EntryPoint.GetType Is GetType(JArray) Then
                                        [Step] = 22
                                        Dim EntryPointJArray As JArray = CType(EntryPoint, JArray)
                                        [Step] = 23
                                        For Each I As String In EntryPointJArray
                                            [Step] = 24
                                            If I.Contains("FENREVELEngine") Then
                                                [Step] = 25
                                                IsFENREVELContainer = True

                                                Exit For
                                            End If
                                        Next
                                    End If

                                    [Step] = 26
                                    ' Only containers whose State.Status is "running" are kept.
                                    If newContainer.status = "running" Then

                                        If IsFENREVELContainer Then
                                            [Step] = 27
                                            newList.Add(newContainer)
                                        End If
                                    End If

                                End If

                            Catch ex As Exception
                                [Step] = 28
                            End Try

                        Next

                    End If


                End If


            End If
            ' m_SystemError01 makes "OK" log once after a failure, not on every successful call.
            If m_SystemError01 = True Then
                m_SystemError01 = False
                LogSystemError(0, False, "Container", "Status", "Processing", 1, "OK", False, False, "")
            End If

            Return newList

        Catch ex As Exception
            m_SystemError01 = True
            LogSystemError(0, True, "Container", "Status", "Processing", 1, "Error in container status processing: Step Number: " & [Step].ToString & " Exception: " & ex.Message, False, False, "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns standard output line by line. Returns an empty array if no process was started.
    ''' </summary>
    Private Shared Function readCommandLines(ByVal exe As String, ByVal args As String) As String()
        Dim results As New List(Of String)
        Dim p As Process = getProcess(exe, args)
        If p Is Nothing Then
            Console.WriteLine("FAIL")
        Else
            Using sr As StreamReader = p.StandardOutput
                While Not sr.EndOfStream
                    results.Add(sr.ReadLine())
                End While
                ' Output has reached its end, so a process that is still alive is killed rather
                ' than left running.
                If Not p.HasExited Then p.Kill()
            End Using
            p.Dispose()
        End If
        Return results.ToArray()
    End Function

    ''' <summary>
    ''' Returns the whole output as one string. It is empty when no process started or nothing was
    ''' written.
    ''' </summary>
    Private Shared Function readCommandText(ByVal exe As String, ByVal args As String) As String
        Dim result As String = ""
        Dim p As Process = getProcess(exe, args)
        If p Is Nothing Then
            Console.WriteLine("FAIL")
        Else
            Using sr As StreamReader = p.StandardOutput
                While Not sr.EndOfStream
                    result = sr.ReadToEnd()
                End While
                If Not p.HasExited Then p.Kill()
            End Using
            p.Dispose()
        End If
        Return result
    End Function

    ''' <summary>
    ''' Redirecting standard output requires UseShellExecute to be False.
    ''' </summary>
    Private Shared Function getProcess(ByVal exe As String, ByVal args As String) As Process
        Return Process.Start(New ProcessStartInfo(exe, args) With {
          .RedirectStandardOutput = True,
          .UseShellExecute = False
         })
    End Function


End Class
