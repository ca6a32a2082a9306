' Stand-in for the game's script hook (namespace GTA): its loader and frame loop. Main loads the script assembly named on
' the command line, creates each public Script subclass and runs it; standard input, one command a line, stands in for
' the keyboard, the pad, the console and the other scripts (the mods menu among them).
Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

Namespace GTA

    ''' <summary>The running game: its scripts, the world step, the frames.</summary>
    Friend NotInheritable Class Host
        Private Sub New()
        End Sub

        Friend Shared ReadOnly Scripts As New List(Of Script)
        ' the script whose handler runs now
        Friend Shared Current As Script
        ''' <summary>
        ''' Frames are paced by waiting up to 33 ms for an input line, not by the game's render
        ''' rate, so a frame comes sooner when a command arrives and a script's Interval is met only
        ''' to within about one frame.
        ''' </summary>
        Friend Const FrameMs As Integer = 33
        ' the mods-menu script, which the host stands in for
        Friend Const ModsMenuGuid As String = "54934b85-ffff-ffff-ffff-1051db2f6b29"
        Friend Shared ReadOnly ModsMenuEntries As New List(Of String)
        Private Shared ReadOnly Pending As New Queue(Of Tuple(Of Script, String, String, Object()))
        ' keys and pad buttons pressed: released after the next tick
        Friend Shared ReadOnly PressedKeys As New List(Of Keys)
        Friend Shared ReadOnly PressedButtons As New List(Of Integer)
        Private Shared LastStep As DateTime = DateTime.Now
        Private Shared ReadOnly TheGraphics As New Graphics()

        Friend Shared Sub Send(sender As Script, target As String, command As String, parameters As Object())
            SyncLock Pending
                Pending.Enqueue(Tuple.Create(sender, target, command, parameters))
            End SyncLock
        End Sub

        Private Shared Sub Deliver()
            Dim items As List(Of Tuple(Of Script, String, String, Object()))
            SyncLock Pending
                items = Pending.ToList()
                Pending.Clear()
            End SyncLock
            For Each m In items
                Dim sender = m.Item1, target = m.Item2, command = m.Item3, parameters = If(m.Item4, {})
                If String.Equals(target, ModsMenuGuid, StringComparison.OrdinalIgnoreCase) Then
                    ' the mods menu lists the script under the name sent and answers "added"
                    If String.Equals(command, "add", StringComparison.OrdinalIgnoreCase) AndAlso sender IsNot Nothing Then
                        Dim name = If(parameters.Length > 1, Convert.ToString(parameters(1)), "")
                        ' The mods menu is not a loaded script here: the host answers "add"
                        ' itself, lists a name once however often it is sent, and queues the
                        ' "added" reply, which reaches the sender on the next frame's Deliver.
                        If Not ModsMenuEntries.Contains(name) Then ModsMenuEntries.Add(name) : Game.Record("mods menu", "added " & name)
                        Send(ModsMenu.Instance, sender.GUID.ToString(), "added", {})
                    End If
                    Continue For
                End If
                For Each s In Scripts.Where(Function(x) String.Equals(x.GUID.ToString(), target, StringComparison.OrdinalIgnoreCase))
                    Dim d As ScriptCommandDelegate = Nothing
                    If s.Commands.TryGetValue(command, d) Then Run(s, "command " & command, Sub() d(sender, New ObjectCollection(parameters)))
                Next
            Next
        End Sub

        ''' <summary>Runs a script's handler; an error is printed and the game goes on.</summary>
        Friend Shared Sub Run(s As Script, what As String, action As Action)
            Dim was = s.Busy, before = Current
            s.Busy = True
            Current = s
            Try
                action()
            Catch ex As Exception
                Console.WriteLine("error in {0} {1}: {2}: {3}", s.GetType().Name, what, ex.GetType().Name, ex.Message)
            Finally
                s.Busy = was
                Current = before
            End Try
        End Sub

        ''' <summary>One frame: the world steps, commands arrive, scripts due tick, scripts draw.</summary>
        Friend Shared Sub Frame()
            Dim now = DateTime.Now
            World.Step(now.Subtract(LastStep).TotalSeconds)
            LastStep = now
            MoveMouse()
            Deliver()
            Dim ticked = False
            For Each s In Scripts.ToList()
                If s.Busy OrElse now < s.NextTick Then Continue For
                s.NextTick = now.AddMilliseconds(Math.Max(0, s.Interval))
                Run(s, "Tick", AddressOf s.RaiseTick)
                ticked = True
            Next
            ' A key or pad press from the key and pad commands is let go after the first frame in
            ' which any script ticked, so it lasts at least one tick, unlike a real key, which
            ' stays down as long as it is held.
            If ticked Then ReleasePressed()
            For Each s In Scripts.ToList()
                Dim e As New GraphicsEventArgs(TheGraphics)
                Run(s, "PerFrameDrawing", Sub() s.RaisePerFrameDrawing(e))
            Next
            Game.EndFrame()
        End Sub

        ''' <summary>The player aiming at a point: the game's camera turns to it; a script's camera is turned by moving
        ''' the mouse toward it a little each frame (right turns right, up looks up), as a hand would.</summary>
        Private Shared Sub MoveMouse()
            ' Mouse movement is made up here from the aim command rather than read from a device:
            ' it is cleared each frame, then set to three units per degree still to turn, e.g.
            ' want.Z 350 and Rot.Z 10 wrap to a turn of -20, giving MouseX 60.
            Game.MouseX = 0 : Game.MouseY = 0
            If Game.AimAt Is Nothing Then Return
            Dim target = Game.AimAt.Value
            World.GameCamera.Direction = target - World.PlayerPed.WorldPos()
            Dim cam = Game.CurrentCamera
            If cam.IsGameCamera Then Return
            Dim want = Helper.DirectionToRotation(target - cam.WorldPos(), 0)
            Dim turn = (want.Z - cam.Rot.Z) Mod 360
            If turn > 180 Then turn -= 360
            If turn < -180 Then turn += 360
            Game.MouseX = CInt(Math.Round(-turn * 3))
            Game.MouseY = CInt(Math.Round(-(want.X - cam.Rot.X) * 3))
        End Sub

        Private Shared Sub ReleasePressed()
            For Each b In PressedButtons
                Game.PadHeld.Remove(b)
            Next
            PressedButtons.Clear()
            Game.PadJustPressed.Clear()
            For Each k In PressedKeys.ToList()
                PressedKeys.Remove(k)
                Key(k, False)
            Next
        End Sub

        ''' <summary>A keyboard key goes down or up: the scripts hear of it.</summary>
        Friend Shared Sub Key(k As Keys, down As Boolean)
            If down Then Game.KeysHeld.Add(k) Else Game.KeysHeld.Remove(k)
            For Each s In Scripts.Where(Function(x) Not x.Busy).ToList()
                Dim e As New KeyEventArgs(k)
                If down Then Run(s, "KeyDown", Sub() s.RaiseKeyDown(e)) Else Run(s, "KeyUp", Sub() s.RaiseKeyUp(e))
            Next
        End Sub

        ''' <summary>Frames for the given time of the clock.</summary>
        Friend Shared Sub RunFor(ms As Integer)
            Dim until = DateTime.Now.AddMilliseconds(ms)
            Do
                Frame()
                Dim left = until.Subtract(DateTime.Now).TotalMilliseconds
                If left <= 0 Then Exit Do
                Thread.Sleep(CInt(Math.Min(FrameMs, left)))
            Loop While DateTime.Now < until
        End Sub
    End Class

    ''' <summary>The mods-menu script, as the sender of its commands.</summary>
    Friend Class ModsMenu
        Inherits Script

        Friend Shared ReadOnly Instance As New ModsMenu()

        Private Sub New()
            GUID = New Guid(Host.ModsMenuGuid)
        End Sub
    End Class

    Public NotInheritable Class Loader
        Private Sub New()
        End Sub

        Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Private Shared ReadOnly Started As DateTime = DateTime.Now

        Public Shared Function Main(args As String()) As Integer
            If args.Length < 1 Then
                Console.WriteLine("usage: GTA.exe <script assembly>   (commands on standard input; see README)")
                Return 2
            End If
            Dim asm = Assembly.LoadFrom(IO.Path.GetFullPath(args(0)))
            For Each t In asm.GetExportedTypes().Where(Function(x) GetType(Script).IsAssignableFrom(x) AndAlso Not x.IsAbstract)
                If t.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For
                Try
                    Host.Scripts.Add(DirectCast(Activator.CreateInstance(t), Script))
                    Console.WriteLine("loaded script {0}", t.FullName)
                Catch ex As TargetInvocationException
                    Console.WriteLine("error creating {0}: {1}", t.FullName, ex.InnerException.Message)
                End Try
            Next
            Dim lines As New BlockingCollection(Of String)()
            Dim reader As New Thread(Sub()
                                         Dim line = Console.ReadLine()
                                         While line IsNot Nothing
                                             lines.Add(line)
                                             line = Console.ReadLine()
                                         End While
                                         lines.CompleteAdding()
                                     End Sub) With {.IsBackground = True}
            reader.Start()
            Do
                Host.Frame()
                Dim line As String = Nothing
                If lines.TryTake(line, Host.FrameMs) Then
                    If Not Execute(line) Then Exit Do
                ElseIf lines.IsCompleted Then
                    Exit Do
                End If
            Loop
            Return 0
        End Function

        ''' <summary>One command line; False to quit.</summary>
        Private Shared Function Execute(line As String) As Boolean
            Dim parts = line.Trim().Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 0 OrElse parts(0).StartsWith("#") Then Return True
            Dim rest = If(parts.Length > 1, line.Trim().Substring(parts(0).Length).Trim(), "")
            Try
                Select Case parts(0).ToLowerInvariant()
                    Case "key"
                        ' A key press goes to the scripts at once and its release waits for
                        ' ReleasePressed, whereas "hold" sends only the press and leaves the key
                        ' down until a "release" line.
                        Dim k = ParseKey(parts(1))
                        Game.LastKeyInput = DateTime.Now
                        Host.Key(k, True)
                        Host.PressedKeys.Add(k)
                    Case "hold", "release"
                        Dim gk As GameKey
                        If [Enum].TryParse(parts(1), True, gk) AndAlso Not IsNumeric(parts(1)) Then
                            If parts(0).ToLowerInvariant() = "hold" Then Game.GameKeysHeld.Add(gk) Else Game.GameKeysHeld.Remove(gk)
                        ElseIf parts(0).ToLowerInvariant() = "hold" Then
                            Game.LastKeyInput = DateTime.Now
                            Host.Key(ParseKey(parts(1)), True)
                        Else
                            Host.Key(ParseKey(parts(1)), False)
                        End If
                    Case "pad"
                        Dim b = Integer.Parse(parts(1), Inv)
                        Game.PadHeld.Add(b) : Game.PadJustPressed.Add(b)
                        Host.PressedButtons.Add(b)
                        Game.LastPadInput = DateTime.Now
                    Case "padhold"
                        Dim b = Integer.Parse(parts(1), Inv)
                        If Game.PadHeld.Add(b) Then Game.PadJustPressed.Add(b)
                        Game.LastPadInput = DateTime.Now
                    Case "padrelease"
                        Game.PadHeld.Remove(Integer.Parse(parts(1), Inv))
                    Case "console"
                        Dim e As New ConsoleEventArgs(If(parts.Length > 1, parts(1), ""))
                        For Each s In Host.Scripts.ToList()
                            Host.Run(s, "ConsoleCommand", Sub() s.RaiseConsoleCommand(e))
                        Next
                    Case "script"
                        For Each s In Host.Scripts
                            Host.Send(ModsMenu.Instance, s.GUID.ToString(), parts(1), parts.Skip(2).Cast(Of Object)().ToArray())
                        Next
                    Case "move"
                        Dim p = Game.PlayerPed
                        ' The player is moved by setting the position and zeroing the velocity
                        ' directly, after detaching it from whatever carries it, rather than
                        ' walking or driving there.
                        p.DetachNow()
                        p.Pos = Point(parts, 1) : p.Vel = Vector3.Zero
                    Case "aim"
                        Game.AimAt = Point(parts, 1)
                    Case "wait"
                        ' "wait" runs frames without reading input for that many milliseconds, so
                        ' lines that arrive meanwhile are queued and applied, one per frame, after
                        ' it ends.
                        Host.RunFor(Integer.Parse(parts(1), Inv))
                    Case "state"
                        PrintState()
                    Case "quit", "exit"
                        Return False
                    Case Else
                        Console.WriteLine("unknown command: " & parts(0))
                End Select
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is IndexOutOfRangeException
                Console.WriteLine("bad command: " & line & " (" & ex.Message & ")")
            End Try
            Return True
        End Function

        Private Shared Function ParseKey(name As String) As Keys
            Return DirectCast([Enum].Parse(GetType(Keys), name, True), Keys)
        End Function

        Private Shared Function Point(parts As String(), from As Integer) As Vector3
            Return New Vector3(Single.Parse(parts(from), Inv), Single.Parse(parts(from + 1), Inv), Single.Parse(parts(from + 2), Inv))
        End Function

        Private Shared Sub PrintState()
            Dim p = Game.PlayerPed, pl = World.ThePlayer
            Console.WriteLine("--- state at {0:0.0} s", DateTime.Now.Subtract(Started).TotalSeconds)
            Console.WriteLine(String.Format(Inv, "player {0} velocity {1} health {2} armor {3} wanted {4}{5}{6}",
                                            p.WorldPos(), p.Vel, p.HealthValue, p.ArmorValue, pl.Wanted,
                                            If(p.Ragdolled, " ragdoll", ""), If(p.Dead, " dead", "")))
            Console.WriteLine(String.Format(Inv, "camera {0} looking {1}{2}", Game.CurrentCamera.WorldPos(), Game.CurrentCamera.Direction,
                                            If(Game.CurrentCamera.IsGameCamera, "", " (script camera)")))
            ' peds carrying objects: the jetpack pilots
            For Each ped In World.Peds.Where(Function(x) Not x.Deleted)
                Dim carried = World.Objects.Where(Function(o) Not o.Deleted AndAlso o.Parent Is ped).Select(Function(o) o.ModelOf.Name).ToList()
                If carried.Count = 0 Then Continue For
                Dim airborne = ped.Root().Pos.Z > ped.Root().RestHeight + 0.05
                Console.WriteLine(String.Format(Inv, "{0} at {1} velocity {2} health {3}{4} carries {5}{6}", Game.Describe(ped), ped.WorldPos(),
                                                ped.Velocity_, ped.HealthValue, If(ped.Dead, " dead", ""), String.Join(", ", carried),
                                                If(airborne, " flying", " on the ground")))
            Next
            For Each v In World.Vehicles.Where(Function(x) Not x.Deleted)
                Console.WriteLine(String.Format(Inv, "{0} at {1} health {2}{3}", Game.Describe(v), v.WorldPos(), v.HealthValue, If(v.Wrecked, " destroyed", "")))
            Next
            For Each b In World.Entities().Where(Function(e) e.Blip IsNot Nothing AndAlso Not e.Blip.Deleted)
                Console.WriteLine("blip {0} {1} on {2}", b.Blip.Name, b.Blip.Color, Game.Describe(b))
            Next
            If Game.FadedOut Then Console.WriteLine("screen faded out")
            For Each snd In Game.Sounds
                Console.WriteLine("sound playing: {0} (id {1})", snd.Value, snd.Key)
            Next
            SyncLock Game.Prints
                For Each t In Game.Prints.Where(Function(x) x.Value > DateTime.Now)
                    Console.WriteLine("hud: " & t.Key)
                Next
            End SyncLock
            For Each d In Game.LastFrame
                Console.WriteLine("drawn: " & d)
            Next
            For Each r In Game.TakePlayed()
                Console.WriteLine(r)
            Next
        End Sub
    End Class

End Namespace
