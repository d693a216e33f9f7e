'' Stand-in for the game's script host (namespace GTA): not the real host, not the game.
'' The peds, vehicles and objects of the flat stand-in world.
Namespace GTA

    Public MustInherit Class Entity
        Private Shared lastId As Integer
        Friend ReadOnly Id As Integer
        Private pos As Vector3
        Private rot As Vector3
        Public Property Model As Model
        Public Property Velocity As Vector3
        Public Property Health As Integer = 100
        Public Property Visible As Boolean = True
        Public Property Collision As Boolean = True
        Public Property FreezePosition As Boolean
        Public AttachedTo As Entity  '' Host side: what it is attached to
        Friend AttachOffset As Vector3
        Friend AttachRotation As Vector3
        Public Proofs As String = ""  '' Host side: the last MakeProofTo

        Protected Sub New(ByVal model As Model, ByVal position As Vector3)
            lastId += 1
            Id = lastId
            Me.Model = model
            pos = position
        End Sub

        Public Overridable Property Position As Vector3
            Get
                If AttachedTo IsNot Nothing Then Return AttachedTo.GetOffsetPosition(AttachOffset)
                Return pos
            End Get
            Set(ByVal value As Vector3)
                pos = value
            End Set
        End Property

        Public Overridable Property Rotation As Vector3
            Get
                If AttachedTo IsNot Nothing Then Return AttachedTo.Rotation + AttachRotation * CSng(180 / Math.PI)
                Return rot
            End Get
            Set(ByVal value As Vector3)
                rot = value
            End Set
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
        End Property

        Public Function GetOffsetPosition(ByVal offset As Vector3) As Vector3
            Return Position + Helper.Rotate(offset, Rotation)
        End Function

        Public Function Exists() As Boolean
            Return World.Entities.Contains(Me)
        End Function

        Public Sub ApplyForce(ByVal force As Vector3)
            Velocity += force
        End Sub

        Public Sub ApplyForce(ByVal force As Vector3, ByVal rotation As Vector3)
            ' The rotation argument is ignored in this stub and only the force is added to
            ' Velocity, while the real host also applies the rotational part.
            Velocity += force
        End Sub

        '' Attaches at an offset in the other entity's axes; the rotation is in radians.
        Friend Sub AttachTo(ByVal other As Entity, ByVal offset As Vector3, ByVal rotation As Vector3)
            AttachedTo = other
            AttachOffset = offset
            AttachRotation = rotation
        End Sub

        Public Sub Detach()
            If AttachedTo Is Nothing Then Return
            pos = Position
            rot = Rotation
            AttachedTo = Nothing
        End Sub

        Public Sub MakeProofTo(ByVal bullets As Boolean, ByVal fire As Boolean, ByVal explosions As Boolean, ByVal collisions As Boolean, ByVal melee As Boolean)
            Proofs = String.Join(",", New Boolean() {bullets, fire, explosions, collisions, melee}.Select(Function(b) b.ToString))
        End Sub

        Public Sub Delete()
            World.Remove(Me)
        End Sub

        Public Sub NoLongerNeeded()
            ' In this stub the entity is removed from the world, so Exists turns False at once.
            ' The real host only hands the entity back to the game, which may keep it for a while.
            World.Remove(Me)
        End Sub

        Public Shared Operator =(ByVal a As Entity, ByVal b As Entity) As Boolean
            Return ReferenceEquals(a, b)
        End Operator
        Public Shared Operator <>(ByVal a As Entity, ByVal b As Entity) As Boolean
            Return Not ReferenceEquals(a, b)
        End Operator
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return ReferenceEquals(Me, obj)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Id
        End Function

        Public Overrides Function ToString() As String
            Return Me.GetType.Name & "#" & Id & " " & Model.ToString
        End Function

        '' Moves by the velocity over the given milliseconds, unless held still.
        Friend Overridable Sub Move(ByVal ms As Integer)
            If FreezePosition OrElse AttachedTo IsNot Nothing Then Return
            pos += Velocity * CSng(ms / 1000)
            If pos.Z < 0 Then  '' Held up by the ground
                pos.Z = 0
                If Velocity.Z < 0 Then Velocity = New Vector3(Velocity.X, Velocity.Y, 0)
            End If
        End Sub
    End Class

    Public Class [Object]
        Inherits Entity
        Friend RecordsCollisions As Boolean  '' Host side: set by SET_OBJECT_RECORDS_COLLISIONS
        Friend Sub New(ByVal model As Model, ByVal position As Vector3)
            MyBase.New(model, position)
        End Sub

        Public Sub AttachToVehicle(ByVal v As Vehicle, ByVal offset As Vector3, ByVal rotation As Vector3)
            AttachTo(v, offset, rotation)
        End Sub
    End Class

    Public Class Vehicle
        Inherits Entity
        Public Property Color As ColorIndex
        Public Property EngineHealth As Single = 1000
        Public Property PetrolTankHealth As Single = 1000
        Public Property isOnFire As Boolean
        Public Property isRequiredForMission As Boolean
        Public Property DoorLock As DoorLock
        Public Property CanBeDamaged As Boolean = True
        Public Property CanBeVisiblyDamaged As Boolean = True
        Public ReadOnly BurstTires As New List(Of VehicleWheel)  '' Host side: the tires that are burst

        Friend Sub New(ByVal model As Model, ByVal position As Vector3)
            MyBase.New(model, position)
            Health = 1000
        End Sub

        Public ReadOnly Property Speed As Single
            Get
                Return Velocity.Length
            End Get
        End Property

        Public ReadOnly Property isUpright As Boolean
            Get
                Return Math.Abs(Rotation.Y) < 90
            End Get
        End Property

        Public ReadOnly Property isOnAllWheels As Boolean
            Get
                Return isUpright AndAlso Position.Z < 0.5
            End Get
        End Property

        Public Sub PlaceOnNextStreetProperly()
            Position = World.GetNextPositionOnStreet(Position)
            Rotation = New Vector3(0, 0, Rotation.Z)
        End Sub

        Public Sub Repair()
            Health = 1000
            EngineHealth = 1000
            PetrolTankHealth = 1000
            isOnFire = False
            BurstTires.Clear()
        End Sub

        Public Sub FixTire(ByVal wheel As VehicleWheel)
            BurstTires.Remove(wheel)
        End Sub

        Public LastBlip As Blip  '' Host side: the blip attached last

        Public Function AttachBlip() As Blip
            LastBlip = New Blip(Me)
            Return LastBlip
        End Function
    End Class

    Public Class Ped
        Inherits Entity
        Public Property PedType As PedType = PedType.CivMale
        Public Property WillFlyThroughWindscreen As Boolean = True
        Public Property CanBeDraggedOutOfVehicle As Boolean = True
        Public ReadOnly Property Task As PedTasks
        Public ReadOnly Property Animation As PedAnimation
        Public ReadOnly Property Euphoria As PedEuphoria
        Friend Vehicle As Vehicle
        Friend ReadOnly Drawable As New Dictionary(Of Integer, Integer)
        Friend ReadOnly Textures As New Dictionary(Of Integer, Integer)
        Friend ReadOnly Props As New Dictionary(Of Integer, Integer)

        Friend Sub New(ByVal model As Model, ByVal position As Vector3)
            MyBase.New(model, position)
            Task = New PedTasks(Me)
            Animation = New PedAnimation(Me)
            Euphoria = New PedEuphoria(Me)
        End Sub

        '' A ped in a vehicle is where the vehicle is, and faces its way.
        Public Overrides Property Position As Vector3
            Get
                If Vehicle IsNot Nothing AndAlso AttachedTo Is Nothing Then Return Vehicle.Position
                Return MyBase.Position
            End Get
            Set(ByVal value As Vector3)
                MyBase.Position = value
            End Set
        End Property

        Public Overrides Property Rotation As Vector3
            Get
                If Vehicle IsNot Nothing AndAlso AttachedTo Is Nothing Then Return Vehicle.Rotation
                Return MyBase.Rotation
            End Get
            Set(ByVal value As Vector3)
                MyBase.Rotation = value
            End Set
        End Property

        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                Return Vehicle
            End Get
        End Property

        Public Function isInVehicle() As Boolean
            Return Vehicle IsNot Nothing
        End Function

        Public Function isSittingInVehicle(ByVal v As Vehicle) As Boolean
            Return v IsNot Nothing AndAlso Vehicle Is v
        End Function

        Public ReadOnly Property isGettingIntoAVehicle As Boolean
            Get
                ' This is always False here because WarpIntoVehicle puts the ped in at once. The
                ' real host reports True while a ped is walking into a vehicle.
                Return False
            End Get
        End Property

        Public Sub WarpIntoVehicle(ByVal v As Vehicle, ByVal seat As VehicleSeat)
            Vehicle = v
            World.Say("task " & ToString() & ": into " & v.ToString & " as " & seat.ToString)
        End Sub

        '' Leaves the vehicle and stands on its left.
        Friend Sub LeaveVehicle()
            If Vehicle Is Nothing Then Return
            Dim v As Vehicle = Vehicle
            Vehicle = Nothing
            MyBase.Position = v.GetOffsetPosition(New Vector3(-2, 0, 0)).ToGround
        End Sub

        Public Function GetBonePosition(ByVal bone As Bone) As Vector3
            ' The bone argument is ignored: every bone gives the same point, 0.7 above the ped's
            ' position.
            Return Position + Vector3.WorldUp * 0.7F
        End Function

        Friend Overrides Sub Move(ByVal ms As Integer)
            If Vehicle Is Nothing Then MyBase.Move(ms)
        End Sub
    End Class

    Public Class PedTasks
        Private ReadOnly ped As Ped
        Friend Sub New(ByVal p As Ped)
            ped = p
        End Sub

        Private Sub Give(ByVal what As String)
            World.Say("task " & ped.ToString & ": " & what)
        End Sub

        '' Stops at once, which takes the ped out of its vehicle too.
        Public Sub ClearAllImmediately()
            ped.LeaveVehicle()
            Give("ClearAllImmediately")
        End Sub

        Public Sub ClearAll()
            Give("ClearAll")
        End Sub

        Public Sub CruiseWithVehicle(ByVal v As Vehicle, ByVal speed As Single, ByVal obeyTrafficLaws As Boolean)
            ' The stub sets the vehicle's velocity along its facing at once and ignores
            ' obeyTrafficLaws, where the real host gives the ped a driving task.
            Give("CruiseWithVehicle " & v.ToString & " speed " & speed)
            v.Velocity = v.Direction * speed
        End Sub

        Public Sub FleeFromChar(ByVal other As Ped, ByVal onPavements As Boolean, ByVal duration As Integer)
            ' This only prints the task; unlike in the real host, the ped does not move away.
            Give("FleeFromChar " & other.ToString & " for " & duration & " ms")
        End Sub
    End Class

    Public Class PedAnimation
        Private ReadOnly ped As Ped
        Private playing As String = ""
        Private started As Integer
        Friend Sub New(ByVal p As Ped)
            ped = p
        End Sub

        ''' <summary>
        ''' The speed and flags arguments are ignored here.
        ''' </summary>
        Public Sub Play(ByVal animSet As AnimationSet, ByVal name As String, ByVal speed As Single, ByVal flags As AnimationFlags)
            playing = animSet.Name & "/" & name
            started = World.Time
        End Sub

        Public Function isPlaying(ByVal animSet As AnimationSet, ByVal name As String) As Boolean
            Return playing = animSet.Name & "/" & name
        End Function

        '' The part played, from 0 to 1; each animation lasts a second.
        Public Function GetCurrentAnimationTime(ByVal animSet As AnimationSet, ByVal name As String) As Single
            If Not isPlaying(animSet, name) Then Return 0
            Return Math.Min(1, (World.Time - started) / 1000.0F)
        End Function
    End Class

    Public Class PedEuphoria
        Public ReadOnly Property BodyBalance As EuphoriaBehaviour
        Friend Sub New(ByVal p As Ped)
            BodyBalance = New EuphoriaBehaviour(p, "BodyBalance")
        End Sub
    End Class

    Public Class EuphoriaBehaviour
        Private ReadOnly ped As Ped, name As String
        Friend Sub New(ByVal p As Ped, ByVal behaviour As String)
            ped = p
            name = behaviour
        End Sub

        Public Sub Start(ByVal duration As Integer)
            ' This only prints; no balance behaviour runs on the ped.
            World.Say("task " & ped.ToString & ": " & name & " for " & duration & " ms")
        End Sub
    End Class

    Public Class Blip
        Private ReadOnly entity As Entity
        Private deleted As Boolean
        Public Property Color As BlipColor
        Public Property Name As String = ""
        Public Property Display As BlipDisplay = BlipDisplay.ArrowAndMap

        Friend Sub New(ByVal e As Entity)
            entity = e
        End Sub

        Public Sub Delete()
            deleted = True
        End Sub

        Public Function Exists() As Boolean
            Return Not deleted AndAlso entity.Exists
        End Function
    End Class

End Namespace
