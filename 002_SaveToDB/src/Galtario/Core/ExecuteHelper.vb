Imports System.IO

Namespace Galtario.Core
''' <summary>
''' Runs command lines and external programs for the ribbon tools and the CMD event handlers.
''' </summary>
Friend NotInheritable Class ExecuteHelper
    Private Sub New()
    End Sub

    ''' <summary>The folder of the add-in assembly.</summary>
    Friend Shared Function GetExecutingAssemblyDirectory() As String
        Return Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath)
    End Function

    ''' <summary>
    ''' The program of a command line: its first word, or the quoted text it starts with.
    ''' </summary>
    Friend Shared Function GetCommandFileName(ByVal command As String) As String
        Return SplitCommand(command)(0)
    End Function

    ''' <summary>
    ''' Runs a command line through the command shell in the given folder and waits for it. A
    ''' leading "cmd " is the shell itself. On failure, report holds what the command wrote.
    ''' </summary>
    Friend Shared Function ExecuteCmd(ByVal command As String, ByVal directory As String, ByRef report As String) As Boolean
        If command.StartsWith("cmd ", StringComparison.OrdinalIgnoreCase) Then command = command.Substring(4).TrimStart()
        Dim info As ProcessStartInfo
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            info = New ProcessStartInfo("cmd.exe", "/c " & command)
        Else
            info = New ProcessStartInfo("/bin/sh", "-c """ & command.Replace("\", "\\").Replace("""", "\""") & """")
        End If
        info.UseShellExecute = False
        info.CreateNoWindow = True
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        If Not String.IsNullOrEmpty(directory) AndAlso IO.Directory.Exists(directory) Then info.WorkingDirectory = directory
        Try
            Using p As Process = Process.Start(info)
                Dim errors = p.StandardError.ReadToEndAsync()
                Dim output As String = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode = 0 Then Return True
                report = (output & errors.Result).Trim()
                Return False
            End Using
        Catch ex As ComponentModel.Win32Exception
            report = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Starts a command line (a program and its arguments) from the given folder.</summary>
    Friend Shared Function StartProcess(ByVal command As String, ByVal directory As String, ByRef report As String) As Boolean
        Dim parts = SplitCommand(command)
        Return StartProcess(parts(0), parts(1), directory, report)
    End Function

    ''' <summary>
    ''' Starts a program without waiting for it. A program found in the folder is started from
    ''' there; one that cannot be started leaves its reason in report.
    ''' </summary>
    Friend Shared Function StartProcess(ByVal fileName As String, ByVal arguments As String, ByVal directory As String, ByRef report As String) As Boolean
        Dim info As New ProcessStartInfo(fileName, arguments)
        If Not String.IsNullOrEmpty(directory) AndAlso IO.Directory.Exists(directory) Then
            info.WorkingDirectory = directory
            If File.Exists(Path.Combine(directory, fileName)) Then info.FileName = Path.Combine(directory, fileName)
        End If
        Try
            Process.Start(info)?.Dispose()
            Return True
        Catch ex As ComponentModel.Win32Exception
            report = fileName & vbCr & vbCr & ex.Message
            Return False
        End Try
    End Function

    Private Shared Function SplitCommand(ByVal command As String) As String()
        command = command.Trim()
        Dim split As Integer
        If command.StartsWith("""", StringComparison.Ordinal) Then
            split = command.IndexOf(""""c, 1)
            If split < 0 Then Return {command.Trim(""""c), String.Empty}
            Return {command.Substring(1, split - 1), command.Substring(split + 1).Trim()}
        End If
        split = command.IndexOf(" "c)
        If split < 0 Then Return {command, String.Empty}
        Return {command.Substring(0, split), command.Substring(split + 1).Trim()}
    End Function

End Class
End Namespace
