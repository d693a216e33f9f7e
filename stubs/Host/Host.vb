'' The example that does the host's part, beside the stand-in for the game and its script
'' host: not the real host. It loads the built script assembly named on its command line,
'' creates each Script class in it, then reads typed commands, one a line.
Public Module Host
    Public ReadOnly Scripts As New List(Of Script)

    Function Main(ByVal args() As String) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: Host.exe PATH_TO_SCRIPT.dll")
            Return 2
        End If
        Load(args(0))
        Dim line As String = Console.ReadLine
        While line IsNot Nothing AndAlso Execute(line)
            line = Console.ReadLine
        End While
        Return 0
    End Function

    '' A new world, then each Script class of the assembly, created as the host creates it.
    Public Sub Load(ByVal path As String)
        World.Reset()
        Scripts.Clear()
        For Each t As Type In Reflection.Assembly.LoadFrom(path).GetTypes
            If t.IsSubclassOf(GetType(Script)) AndAlso Not t.IsAbstract Then
                Console.WriteLine("loading " & t.Name)
                Try
                    Scripts.Add(DirectCast(Activator.CreateInstance(t), Script))
                Catch ex As Reflection.TargetInvocationException
                    Console.WriteLine("error creating " & t.Name & ": " & ex.InnerException.ToString)
                End Try
            End If
        Next
    End Sub

    '' Runs one typed command; False on quit.
    Public Function Execute(ByVal line As String) As Boolean
        Dim words() As String = line.Trim.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return True
        Dim rest As String = line.Trim.Substring(words(0).Length).Trim
        Dim player As Ped = Game.LocalPlayer.Character
        Select Case words(0).ToLowerInvariant
            Case "tick"
                ' Each round raises Tick once on every script in load order, advancing the world
                ' by that script's Interval first. Scripts with different intervals therefore tick
                ' equally often, unlike a host that ticks each script on its own interval.
                For i As Integer = 1 To If(words.Length > 1, CInt(words(1)), 1)
                    For Each s As Script In Scripts
                        World.Advance(s.Interval)
                        Threading.Thread.Sleep(s.Interval)  ''The host paces its ticks in real time
                        Raise(s, "Tick", Sub() s.RaiseTick())
                    Next
                Next
            Case "key"
                Dim k As Keys = ParseKey(words(1))
                Game.HeldKeys.Add(k)
                ' KeyDown and KeyUp are raised back to back, with the key held only during
                ' KeyDown, so no tick falls between the press and the release.
                ForEachScript("KeyDown", Sub(s) s.RaiseKeyDown(k))
                Game.HeldKeys.Remove(k)
                ForEachScript("KeyUp", Sub(s) s.RaiseKeyUp(k))
            Case "hold", "release"
                Dim gk As GameKey
                If [Enum].TryParse(words(1), True, gk) Then
                    If words(0).ToLowerInvariant = "hold" Then Game.HeldGameKeys.Add(gk) Else Game.HeldGameKeys.Remove(gk)
                ElseIf words(0).ToLowerInvariant = "hold" Then
                    Game.HeldKeys.Add(ParseKey(words(1)))
                Else
                    Game.HeldKeys.Remove(ParseKey(words(1)))
                End If
            Case "console"
                ForEachScript("ConsoleCommand", Sub(s) s.RaiseConsoleCommand(rest))
            Case "script"
                Dim sender As Script = Scripts.FirstOrDefault  ''As sent by another script
                ForEachScript("script command", Sub(target) target.SendScriptCommand(sender, rest, New ObjectCollection))
            Case "draw"
                ForEachScript("PerFrameDrawing", Sub(s) s.RaisePerFrameDrawing())
            Case "goto"
                player.Position = Point(words, 1)
            Case "aim"
                Game.CurrentCamera.Target = Point(words, 1)
            Case "enter"
                Dim nearest As Vehicle = World.GetVehicles(player.Position, 1000).OrderBy(Function(v) v.Position.DistanceTo(player.Position)).FirstOrDefault
                If nearest Is Nothing Then
                    Console.WriteLine("no vehicle to enter")
                Else
                    player.WarpIntoVehicle(nearest, VehicleSeat.Driver)
                End If
            Case "leave"
                player.Task.ClearAllImmediately()
            Case "spawn"
                Dim at As Vector3 = Point(words, 3)
                Select Case words(1).ToLowerInvariant
                    Case "car"
                        World.CreateVehicle(words(2), at)
                    Case "cop"
                        World.CreatePed(words(2), at).PedType = PedType.Cop
                    Case Else
                        World.CreatePed(words(2), at)
                End Select
            Case "clothes"
                Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", player, CInt(words(1)), CInt(words(2)), CInt(words(3)))
            Case "world"
                For Each e As Entity In World.All
                    Console.WriteLine(Describe(e))
                Next
                Console.WriteLine("player wanted level " & Game.LocalPlayer.WantedLevel & ", ignored by everyone " & Game.LocalPlayer.IgnoredByEveryone & ", clock " & World.Time & " ms")
            Case "quit"
                Return False
            Case Else
                Console.WriteLine("unknown command: " & words(0))
        End Select
        Return True
    End Function

    Private Sub ForEachScript(ByVal what As String, ByVal action As Action(Of Script))
        For Each s As Script In Scripts
            Raise(s, what, Sub() action(s))
        Next
    End Sub

    '' An exception thrown in a script's handler is printed, and the host goes on.
    Private Sub Raise(ByVal s As Script, ByVal what As String, ByVal action As Action)
        Try
            action()
        Catch ex As Exception
            Console.WriteLine("error in " & s.GetType.Name & " " & what & ": " & ex.ToString)
        End Try
    End Sub

    Private Function ParseKey(ByVal name As String) As Keys
        Return DirectCast([Enum].Parse(GetType(Keys), name, True), Keys)
    End Function

    Private Function Point(ByVal words() As String, ByVal first As Integer) As Vector3
        Return New Vector3(Single.Parse(words(first), CultureInfo.InvariantCulture), Single.Parse(words(first + 1), CultureInfo.InvariantCulture), Single.Parse(words(first + 2), CultureInfo.InvariantCulture))
    End Function

    Private Function Describe(ByVal e As Entity) As String
        Dim text As String = e.ToString & " at " & e.Position.ToString & " heading " & e.Rotation.Z.ToString("0.#", CultureInfo.InvariantCulture) & If(e.Visible, " visible", " hidden")
        If e.FreezePosition Then text &= " frozen"
        If Not e.Collision Then text &= " no-collision"
        If e.Velocity <> Vector3.Zero Then text &= " velocity " & e.Velocity.ToString
        If e.AttachedTo IsNot Nothing Then text &= " attached to " & e.AttachedTo.ToString
        Dim p As Ped = TryCast(e, Ped)
        If p IsNot Nothing AndAlso p.CurrentVehicle IsNot Nothing Then text &= " in " & p.CurrentVehicle.ToString
        If p IsNot Nothing AndAlso Not p.WillFlyThroughWindscreen Then text &= " no-windscreen"
        If p IsNot Nothing AndAlso Not p.CanBeDraggedOutOfVehicle Then text &= " not-dragged-out"
        If p Is Game.LocalPlayer.Character Then text &= " (player)"
        If e.Proofs <> "" Then text &= " proofs " & e.Proofs
        Dim v As Vehicle = TryCast(e, Vehicle)
        If v IsNot Nothing Then text &= " health " & v.Health & " engine " & v.EngineHealth & " doors " & v.DoorLock.ToString & " colour " & v.Color.ToString
        If v IsNot Nothing AndAlso v.LastBlip IsNot Nothing AndAlso v.LastBlip.Exists Then text &= " blip " & v.LastBlip.Color.ToString & " """ & v.LastBlip.Name & """ " & v.LastBlip.Display.ToString
        Return text
    End Function
End Module
