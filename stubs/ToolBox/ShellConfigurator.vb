' Stand-in for the ToolBox.Bridge package, which no registry here serves: only the members the
' licence host calls. Term runs a command through bash -c and returns what it printed.
Imports System.Diagnostics

Namespace ToolBox.Bridge
    Public Enum Output
        [False]
    End Enum

    Public Class Response
        Public stdout As String
    End Class

    Public Class ShellConfigurator
        ''' <summary>
        ''' Runs Command through bash -c in Directory (the current one when blank); Output.False
        ''' keeps its output off the console. What it writes to stderr is read and left out.
        ''' </summary>
        Public Function Term(Command As String, Output As Output, Directory As String) As Response
            Dim StartInfo As New ProcessStartInfo("bash") With {
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .UseShellExecute = False,
                .WorkingDirectory = Directory
            }
            StartInfo.ArgumentList.Add("-c")
            StartInfo.ArgumentList.Add(Command)
            Using Shell As Process = Process.Start(StartInfo)
                Dim ErrorText = Shell.StandardError.ReadToEndAsync()
                Dim Result As New Response With {.stdout = Shell.StandardOutput.ReadToEnd()}
                ErrorText.Wait()
                Shell.WaitForExit()
                Return Result
            End Using
        End Function
    End Class
End Namespace
