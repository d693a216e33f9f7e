'' Stand-in for the game's script host (namespace GTA): not the real host, not the game.
'' The flat world (ground at Z 0), its clock, the player, the camera, the keys and the screen.
Namespace GTA

    Public NotInheritable Class World
        Private Sub New()
        End Sub

        Friend Shared ReadOnly Entities As New List(Of Entity)
        Friend Shared Random As New Random(1)
        '' The game clock in milliseconds.
        Public Shared Property Time As Integer

        '' Prints one line of what the world does.
        Friend Shared Sub Say(ByVal text As String)
            Console.WriteLine(text)
        End Sub

        '' Empties the world and puts a new player on foot at the origin.
        Public Shared Sub Reset()
            Entities.Clear()
            Random = New Random(1)
            Time = 0
            Game.HeldKeys.Clear()
            Game.HeldGameKeys.Clear()
            Game.LocalPlayer = New Player(New Ped("PLAYER", Vector3.Zero))
            Entities.Add(Game.LocalPlayer.Character)
            Game.CurrentCamera = New Camera()
        End Sub

        '' Advances the clock; what is neither frozen nor attached moves by its velocity.
        Public Shared Sub Advance(ByVal ms As Integer)
            Time += ms
            For Each e As Entity In Entities.ToArray
                e.Move(ms)
            Next
        End Sub

        Public Shared ReadOnly Property All As Entity()
            Get
                Return Entities.ToArray
            End Get
        End Property

        Friend Shared Function Add(Of T As Entity)(ByVal e As T) As T
            Entities.Add(e)
            Say("created " & e.ToString & " at " & e.Position.ToString)
            Return e
        End Function

        Friend Shared Sub Remove(ByVal e As Entity)
            Entities.Remove(e)
            For Each other As Entity In Entities.ToArray
                If other.AttachedTo Is e Then other.Detach()
                Dim p As Ped = TryCast(other, Ped)
                If p IsNot Nothing AndAlso p.Vehicle Is e Then p.LeaveVehicle()
            Next
        End Sub

        Public Shared Function CreateObject(ByVal model As Model, ByVal position As Vector3) As [Object]
            Return Add(New [Object](model, position))
        End Function

        Public Shared Function CreateVehicle(ByVal model As Model, ByVal position As Vector3) As Vehicle
            Return Add(New Vehicle(model, position))
        End Function

        '' A vehicle of a model that the world picks.
        Public Shared Function CreateVehicle(ByVal position As Vector3) As Vehicle
            Return CreateVehicle("AMBIENT_CAR", position)
        End Function

        Public Shared Function CreatePed(ByVal model As Model, ByVal position As Vector3) As Ped
            Return Add(New Ped(model, position))
        End Function

        '' A ped of a model that the world picks.
        Public Shared Function CreatePed(ByVal position As Vector3) As Ped
            Return CreatePed("AMBIENT_PED", position)
        End Function

        Public Shared Function GetPeds(ByVal position As Vector3, ByVal radius As Single) As Ped()
            Return Entities.OfType(Of Ped).Where(Function(p) p.Position.DistanceTo(position) <= radius).ToArray
        End Function

        Public Shared Function GetVehicles(ByVal position As Vector3, ByVal radius As Single) As Vehicle()
            Return Entities.OfType(Of Vehicle).Where(Function(v) v.Position.DistanceTo(position) <= radius).ToArray
        End Function

        '' Every place of the flat world is a street, on the ground.
        Public Shared Function GetNextPositionOnStreet(ByVal position As Vector3) As Vector3
            Return position.ToGround
        End Function

        Public Shared Function GetNextPositionOnPavement(ByVal position As Vector3) As Vector3
            Return position.ToGround
        End Function

        Public Shared Sub AddExplosion(ByVal position As Vector3, ByVal type As ExplosionType, ByVal power As Single)
            AddExplosion(position, type, power, True, False, 1)
        End Sub

        Public Shared Sub AddExplosion(ByVal position As Vector3, ByVal type As ExplosionType, ByVal power As Single, ByVal playSound As Boolean, ByVal noVisual As Boolean, ByVal cameraShake As Single)
            ' No explosion happens here: the stub only prints the type, place and power, ignores
            ' the sound, visual and camera-shake arguments, and pushes or damages nothing.
            Say("explosion " & type.ToString & " at " & position.ToString & " power " & power)
        End Sub

        Public Shared Sub StartFire(ByVal position As Vector3)
            ' Starts no fire, unlike the game; the printed "fire at" line is all that tests can
            ' see.
            Say("fire at " & position.ToString)
        End Sub
    End Class

    Public Structure Model
        Private ReadOnly modelName As String

        Public Sub New(ByVal name As String)
            modelName = name
        End Sub

        Public Shared Widening Operator CType(ByVal name As String) As Model
            Return New Model(name)
        End Operator

        '' The name's one-at-a-time hash, lower case.
        Public ReadOnly Property Hash As Integer
            Get
                Dim h As UInteger = 0
                For Each c As Char In If(modelName, "").ToLowerInvariant
                    h = CUInt((CULng(h) + AscW(c)) And &HFFFFFFFFUL)
                    h = CUInt((CULng(h) + (CULng(h) << 10)) And &HFFFFFFFFUL)
                    h = h Xor (h >> 6)
                Next
                h = CUInt((CULng(h) + (CULng(h) << 3)) And &HFFFFFFFFUL)
                h = h Xor (h >> 11)
                h = CUInt((CULng(h) + (CULng(h) << 15)) And &HFFFFFFFFUL)
                Return BitConverter.ToInt32(BitConverter.GetBytes(h), 0)
            End Get
        End Property

        '' Every model of the stand-in world is one unit wide, two long and one high.
        Public Function GetDimensions() As Vector3
            Return New Vector3(1, 2, 1)
        End Function

        Public Overrides Function ToString() As String
            Return If(modelName, "")
        End Function
    End Structure

    Public Class Player
        Private ped As Ped
        Public Property CanControlCharacter As Boolean = True
        Public Property IgnoredByEveryone As Boolean
        Public Property WantedLevel As Integer
        Friend PendingWantedLevel As Integer

        Friend Sub New(ByVal p As Ped)
            ped = p
        End Sub

        Public ReadOnly Property Character As Ped
            Get
                Return ped
            End Get
        End Property

        '' A new model replaces the character by a new ped of it in the same place.
        Public Property Model As Model
            Get
                Return ped.Model
            End Get
            Set(ByVal value As Model)
                Dim old As Ped = ped
                ped = New Ped(value, old.Position)
                ped.Rotation = old.Rotation
                ped.Vehicle = old.Vehicle
                World.Entities.Remove(old)
                World.Entities.Add(ped)
                World.Say("player model " & old.Model.ToString & " -> " & value.ToString)
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return "Player"
        End Function
    End Class

    '' Stands at the player and looks along the way the player, or its vehicle, faces, until
    '' it is pointed at a place.
    Public Class Camera
        Public Property Target As Vector3?

        Public ReadOnly Property Position As Vector3
            Get
                Return Game.LocalPlayer.Character.Position
            End Get
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                If Target.HasValue Then Return Vector3.Normalize(Target.Value - Position)
                Return Game.LocalPlayer.Character.Direction
            End Get
        End Property

        Public ReadOnly Property Rotation As Vector3
            Get
                Return Helper.DirectionToRotation(Direction, 0)
            End Get
        End Property
    End Class

    Public NotInheritable Class Game
        Private Sub New()
        End Sub

        Public Shared Property LocalPlayer As Player
        Public Shared Property CurrentCamera As Camera
        ''' <summary>
        ''' Fixed at 1280 by 720 here, not read from the screen, so the scaled drawing positions
        ''' that tests check follow from these numbers.
        ''' </summary>
        Public Shared Property Resolution As Size = New Size(1280, 720)
        '' What is held down now.
        Public Shared ReadOnly HeldKeys As New HashSet(Of Keys)
        Public Shared ReadOnly HeldGameKeys As New HashSet(Of GameKey)

        Public Shared Function isKeyPressed(ByVal key As Keys) As Boolean
            Return HeldKeys.Contains(key)
        End Function

        Public Shared Function isGameKeyPressed(ByVal key As GameKey) As Boolean
            Return HeldGameKeys.Contains(key)
        End Function

        Public Shared Sub WaitInCurrentScript(ByVal ms As Integer)
            ' The real host pauses the script for ms; here the shared clock jumps by ms and every
            ' free entity moves at once, so a test's waits are instant and fixed.
            World.Advance(ms)
        End Sub

        Public Shared Sub FadeScreenOut(ByVal ms As Integer, ByVal wait As Boolean)
            World.Say("fade out " & ms & " ms")
            ' Only when wait is True does the stub advance the clock, by the full fade time;
            ' FadeScreenIn never advances it and shows no fade, it only prints a line.
            If wait Then World.Advance(ms)
        End Sub

        Public Shared Sub FadeScreenIn(ByVal ms As Integer)
            World.Say("fade in " & ms & " ms")
        End Sub
    End Class

    Public Class AnimationSet
        Public ReadOnly Property Name As String
        Public Sub New(ByVal setName As String)
            Name = setName
        End Sub
    End Class

    Public Enum GameKey
        Attack
        Sprint
        MoveForward
        MoveBackward
        MoveLeft
        MoveRight
    End Enum

    Public Enum AnimationFlags
        None = 0
    End Enum

    Public Enum PedType
        CivMale
        Cop
    End Enum

    Public Enum VehicleSeat
        Driver = -1
    End Enum

    Public Enum VehicleWheel
        FrontLeft
        FrontRight
        RearLeft
        RearRight
    End Enum

    Public Enum DoorLock
        None = 0
        ImpossibleToOpen = 4
    End Enum

    Public Enum ColorIndex
        Black = 0
    End Enum

    Public Enum BlipColor
        Yellow = 5
    End Enum

    Public Enum BlipDisplay
        Hidden = 0
        ArrowAndMap = 2
    End Enum

    Public Enum ExplosionType
        Rocket = 1
    End Enum

    Public Enum Bone
        Head = 1205
    End Enum

End Namespace
