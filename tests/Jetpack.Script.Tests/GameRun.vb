Imports System.Diagnostics
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' One run of the game: the loader (GTA.exe) loads the script (App.dll) from a folder of its own,
''' so each run has its own App.ini beside it, and takes the commands typed on standard input.
''' </summary>
Public NotInheritable Class GameRun
    Implements IDisposable

    Private Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    Public ReadOnly Folder As String
    Private ReadOnly game As Process
    Private ReadOnly output As New StringBuilder()
    Private steps As Integer

    ''' <summary>Starts the game; ini, when given, is the App.ini found beside the script.</summary>
    Public Sub New(Optional ini As String = Nothing)
        Folder = Path.Combine(Path.GetTempPath(), "jetpack-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        File.Copy(Path.Combine(Bin, "App.dll"), Path.Combine(Folder, "App.dll"))
        If ini IsNot Nothing Then File.WriteAllText(IniFile, ini)
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(Bin, "GTA.exe") & """ """ & Path.Combine(Folder, "App.dll") & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        game = Process.Start(start)
        AddHandler game.OutputDataReceived, Sub(s, e)
                                                 SyncLock output
                                                     If e.Data IsNot Nothing Then output.AppendLine(e.Data)
                                                 End SyncLock
                                             End Sub
        game.BeginOutputReadLine()
    End Sub

    Public ReadOnly Property IniFile As String
        Get
            Return Path.Combine(Folder, "App.ini")
        End Get
    End Property

    ''' <summary>Types the commands and returns what the game printed while it ran them.</summary>
    Public Function Play(ParamArray commands As String()) As String
        steps += 1
        ' A word the loader does not know ends the step: it answers "unknown command: <word>" once
        ' it has run the commands before it.
        Dim word As String = "end-of-step-" & steps
        Dim mark As String = "unknown command: " & word
        For Each c As String In commands
            game.StandardInput.WriteLine(c)
        Next
        game.StandardInput.WriteLine(word)
        game.StandardInput.Flush()
        Dim until As DateTime = Now.AddMinutes(3)
        Do
            SyncLock output
                Dim text As String = output.ToString()
                Dim at As Integer = text.IndexOf(mark)
                If at >= 0 Then
                    output.Remove(0, at + mark.Length)
                    Return text.Substring(0, at)
                End If
            End SyncLock
            If game.HasExited OrElse Now > until Then Throw New TimeoutException("the game stopped before: " & mark)
            Thread.Sleep(20)
        Loop
    End Function

    ''' <summary>Plays the commands again, up to tries times, until the game prints text; returns all it printed.</summary>
    Public Function PlayUntil(text As String, tries As Integer, ParamArray commands As String()) As String
        Dim printed As New StringBuilder()
        For i As Integer = 1 To tries
            printed.Append(Play(commands))
            If printed.ToString().Contains(text) Then Exit For
        Next
        Return printed.ToString()
    End Function

    ''' <summary>Loads the mod: its first tick loads it, which ends with its console line.</summary>
    Public Function Load() As String
        Return Play("wait 2500", "state")
    End Function

    ''' <summary>The value of key in the INI written by the script.</summary>
    Public Function Setting(key As String) As String
        Dim m As Match = Regex.Match(File.ReadAllText(IniFile), "^" & key & "=(.*)$", RegexOptions.Multiline)
        Return If(m.Success, m.Groups(1).Value.Trim(), Nothing)
    End Function

    ''' <summary>The player's position in a state print.</summary>
    Public Shared Function PlayerPos(state As String) As Double()
        Return Vec(Regex.Match(state, "^player (\([^)]*\))", RegexOptions.Multiline).Groups(1).Value)
    End Function

    ''' <summary>"(x, y, z)" as numbers.</summary>
    Public Shared Function Vec(text As String) As Double()
        Return text.Trim("("c, ")"c).Split(","c).Select(Function(x) Double.Parse(x, Inv)).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            game.StandardInput.WriteLine("quit")
            game.StandardInput.Close()
            If Not game.WaitForExit(10000) Then game.Kill()
        Catch ex As InvalidOperationException
        End Try
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
