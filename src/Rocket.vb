' Drives a single spawned game object as a guided rocket that can be fired again and again. The
' constructor spawns the object and retries until it appears, the setTarget methods choose a
' point, a ped or a vehicle, and shoot arms the rocket and starts its flight effect and looping
' sound. After that, Tick must be called on a timer every interval units; it pushes the rocket,
' steers it, arms it, detonates it, and then resets the shared flags so shoot works again. The
' launched, readyToLaunch and readyToBlow flags are the state that shoot and Tick share.
Imports GTA

Public Class Rocket
    Public r As GTA.Object = Nothing
    Public OH As ObjectsHandler = Nothing
    Public flight_direction As Vector3
    ''' <summary>
    ''' Tick adds interval to a counter until it reaches this value, so the defaults 1000 and 10
    ''' detonate the rocket after 100 Ticks even if it hits nothing.
    ''' </summary>
    Public timeOut As Double = 1000
    Private timeOutCounter As Double = 0
    Public interval As Short = 10
    Public safePos As Vector3
    ''' <summary>
    ''' The rocket arms once it is more than safeDist from safePos or within blowDist of its target.
    ''' </summary>
    Public safeDist As Double = 2
    Public blowDist As Double = 6

    ''' <summary>
    ''' While True, Tick re-aims at the target; it turns False once the rocket is nearer the target
    ''' than the launch point.
    ''' </summary>
    Private fixDirection As Boolean = True

    Public explosion_size As Double = 1
    Public explosion_force As Double = 1

    Public PTFXShoot As String = "muz_smg"
    Public PTFXFlight As String = "weap_rocket_player"
    Public PTFXExplosion As String = "exp_ship_destroy"

    ''' <summary>
    ''' Holds the handle from START_PTFX_ON_OBJ; 0 means no trail effect was started.
    ''' </summary>
    Private PTFXFlight_ID As Integer = 0
    Public PTFX_Y_Off As Double = 0
    Public PTFXFlight_Size As Double = 1

    Public shootSound As String = ""
    Public flightSound As String = "GENERAL_WEAPONS_ROCKET_LOOP"
    Public explosionSound As String = ""
    Private sndFlight_ID As Integer = 0

    ''' <summary>
    ''' Vector3.Zero means no point target, so a point exactly at the world origin can't be locked.
    ''' </summary>
    Private locked_vector3 As Vector3 = Vector3.Zero
    Private locked_ped As Ped = Nothing
    Private locked_vehicle As Vehicle = Nothing

    Public speed As Double = 50
    ''' <summary>
    ''' With incrementalSpeed set, this starts at initial_Speed and rises by 0.5 each Tick; 25
    ''' reaches 50 after 50 Ticks.
    ''' </summary>
    Public speedAux As Double
    Public initial_Speed As Double = 25
    Public avoidGroundCollision As Boolean = False
    Public incrementalSpeed As Boolean = False

    Private readyToBlow As Boolean = False
    Private readyToLaunch As Boolean = True
    Public launched As Boolean = False
    Public visibleWhenFlying As Boolean = True
    Public visibleWhenIdle As Boolean = False

    Public vehicleToAttach As Vehicle = Nothing
    Public vehicleAttach_vector As Vector3
    Public vehicleAttachRotation_vector As Vector3

    ''' <summary>
    ''' Each setter clears the other two target kinds, so at most one is set at a time.
    ''' </summary>
    Public Sub setTarget_Vector(ByVal vec As Vector3)
        locked_ped = Nothing
        locked_vehicle = Nothing
        locked_vector3 = vec
    End Sub
    Public Sub setTarget_Ped(ByVal p As Ped)
        locked_ped = p
        locked_vehicle = Nothing
        locked_vector3 = Vector3.Zero
    End Sub
    Public Sub setTarget_Vehicle(ByVal veh As Vehicle)
        locked_ped = Nothing
        locked_vehicle = veh
        locked_vector3 = Vector3.Zero
    End Sub
    Public Function getLockedVec() As Vector3
        Return locked_vector3
    End Function
    Public Function getLockedVehicle() As Vehicle
        Return locked_vehicle
    End Function
    Public Function getLockedPed() As Ped
        Return locked_ped
    End Function
    ''' <summary>
    ''' Creation is retried every 100 units of create_timeout. With 250 it tries three times
    ''' (250→150→50→-50). With 0 it tries once, and with a negative value it loops until the object
    ''' exists.
    ''' </summary>
    Public Sub New(ByVal rocket_model As String, ByVal create_timeout As Short, ByVal pos As Vector3) 'timeout < 0 : no timeout, timeout 0 : try once
        'Wait until missile is loaded in the scene
        Do While r Is Nothing
            r = GTA.World.CreateObject(rocket_model, pos)
            Game.WaitInCurrentScript(100)
            If create_timeout > -1 Then
                create_timeout -= 100
                If create_timeout <= 0 Then
                    Exit Do
                End If
            End If
        Loop

        If Not r Is Nothing Then
            ' Half the model length, negated, so the flight effect attaches at the rear of the
            ' rocket.
            PTFX_Y_Off = r.Model.GetDimensions.Y * -0.5
            If Not OH Is Nothing Then OH.hideObject(r)
        End If
    End Sub
    ''' <summary>
    ''' Does nothing while a shot is in flight or not yet reset. The target priority is ped, then
    ''' vehicle, then point, matching the order used in Tick.
    ''' </summary>
    Public Sub shoot(ByVal safePosition As Vector3)
        If Not launched Then
            If Not readyToLaunch Then Exit Sub

            speedAux = initial_Speed

            If Not locked_ped Is Nothing Then
                locked_vector3 = Vector3.Zero
                locked_vehicle = Nothing
            ElseIf Not locked_vehicle Is Nothing Then
                locked_vector3 = Vector3.Zero
                locked_ped = Nothing
            ElseIf locked_vector3 <> Vector3.Zero Then
                locked_ped = Nothing
                locked_vehicle = Nothing
            End If

            readyToBlow = False
            readyToLaunch = False
            launched = True

            timeOutCounter = 0

            ' Releases the rocket from any vehicle attachment or frozen idle state that Tick's
            ' reset left it in.
            r.FreezePosition = False
            r.Detach()
            r.Visible = visibleWhenFlying
            r.Collision = True

            ' Collision recording stays off until Tick arms the rocket, so contacts near the
            ' launcher don't set it off.
            Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", r, False)

            If PTFXFlight <> "" Then PTFXFlight_ID = Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", PTFXFlight, r, 0, 0, PTFX_Y_Off, 0, 0, 0, PTFXFlight_Size)


            If flightSound <> "" Then
                ' A sound id is fetched only once and then reused for every later shot.
                If sndFlight_ID <= 0 Then sndFlight_ID = Native.Function.Call(Of Integer)("get_sound_id")
                If sndFlight_ID > 0 Then
                    Native.Function.Call("play_sound_from_object", sndFlight_ID, flightSound, r)
                End If
            End If
            ' The launch reference point; both arming and the steering cutoff measure distance
            ' from it.
            safePos = safePosition
            fixDirection = True
        End If
    End Sub
    Public Sub Tick()
        If launched Then
            ' The counter stops growing at timeOut, so it can't overflow during long flights.
            If timeOutCounter < timeOut Then timeOutCounter += interval
            Dim groundCollision, explodePos As Vector3
            If incrementalSpeed Then
                ' Above 80 the velocity is set directly; at 80 or below, force is applied only
                ' while the rocket is slower than speed.
                If speed > 80 Then
                    r.Velocity = flight_direction * speedAux
                Else
                    If r.Velocity.Length < speed Then r.ApplyForce(flight_direction * speedAux)
                End If

                If speedAux < speed Then speedAux += 0.5
            Else
                If speed > 80 Then
                    r.Velocity = flight_direction * speed
                Else
                    If r.Velocity.Length < speed Then r.ApplyForce(flight_direction * speed)
                End If
            End If
            r.Rotation = Helper.DirectionToRotation(flight_direction, 0)

            If avoidGroundCollision Then
                groundCollision = r.Position.ToGround
                ' Within 1 unit of the ground below it, the rocket gets an upward nudge.
                If r.Position.DistanceTo(groundCollision) < 1 Then
                    r.ApplyForce(Vector3.WorldUp * 2)
                End If
            End If


            ' Steering ends once the rocket passes the midpoint. For example, with a target 100
            ' units from safePos, re-aiming stops after about 50 units, and from then on the
            ' rocket flies straight along its last direction.
            If fixDirection Then
                If locked_vector3 <> Vector3.Zero Then
                    flight_direction = Vector3.Normalize(locked_vector3 - r.Position)
                    If r.Position.DistanceTo(safePos) > r.Position.DistanceTo(locked_vector3) Then fixDirection = False 'If its missile pos > locked pos, stop auto-tracking
                ElseIf Not locked_ped Is Nothing Then
                    flight_direction = Vector3.Normalize(locked_ped.Position - r.Position)
                    If r.Position.DistanceTo(safePos) > r.Position.DistanceTo(locked_ped.Position) Then fixDirection = False 'If its missile pos > locked pos, stop auto-tracking
                ElseIf Not locked_vehicle Is Nothing Then
                    flight_direction = Vector3.Normalize(locked_vehicle.Position - r.Position)
                    If r.Position.DistanceTo(safePos) > r.Position.DistanceTo(locked_vehicle.Position) Then fixDirection = False 'If its missile pos > locked pos, stop auto-tracking
                End If
            End If

            If Not readyToBlow Then
                ' With no target at all, the rocket arms on the first Tick.
                If locked_vector3 = Vector3.Zero AndAlso locked_ped Is Nothing AndAlso locked_vehicle Is Nothing Then
                    readyToBlow = True
                    Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", r, True)
                Else
                    If locked_vector3 <> Vector3.Zero Then
                        explodePos = locked_vector3
                    ElseIf Not locked_ped Is Nothing Then
                        explodePos = locked_ped.Position
                    ElseIf Not locked_vehicle Is Nothing Then
                        explodePos = locked_vehicle.Position
                    End If

                    ' With the defaults, moving 2 units from safePos arms the rocket, so the
                    ' blowDist check matters only if safePos is far from the launch.
                    readyToBlow = r.Position.DistanceTo(explodePos) < blowDist OrElse r.Position.DistanceTo(safePos) > safeDist 'first check = going down and way close to goal... second one: already getting out of safe pos
                    If readyToBlow Then Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", r, True) 'Will collide with damage targets to explode
                End If
            End If


            ' Detonates when the timeout is reached, or when the rocket is armed and has recorded
            ' a collision.
            If timeOutCounter >= timeOut OrElse (readyToBlow AndAlso Native.Function.Call(Of Boolean)("HAS_OBJECT_COLLIDED_WITH_ANYTHING", r)) Then
                ' The blast happens where the rocket is, not at the target position.
                explodePos = r.Position

                '-- Reset
                launched = False
                readyToBlow = False
                readyToLaunch = True
                timeOutCounter = 0
                Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", r, False) 'Not needed anymore.
                If PTFXFlight_ID > 0 Then Native.Function.Call("stop_ptfx", PTFXFlight_ID)

                ' Puts the rocket back into its idle state: reattached to a vehicle, hidden
                ' through OH, or frozen, invisible and without collision.
                If Not vehicleToAttach Is Nothing Then
                    r.AttachToVehicle(vehicleToAttach, vehicleAttach_vector, vehicleAttachRotation_vector)
                ElseIf Not OH Is Nothing Then
                    OH.hideObject(r)
                Else
                    r.FreezePosition = True
                    r.Visible = False
                    r.Collision = False
                End If

                If sndFlight_ID > 0 Then Native.Function.Call("stop_sound", sndFlight_ID)

                ' The explosion effect plays only when explosion_size is positive and an effect
                ' name is set.
                If explosion_size > 0 And Not PTFXExplosion = "" Then Native.Function.Call("trigger_PTFX", PTFXExplosion, explodePos.X, explodePos.Y, explodePos.Z, 0, 0, 0, explosion_size)

                If explosionSound <> "" Then Native.Function.Call("PLAY_SOUND_FROM_position", -1, explosionSound, explodePos.X, explodePos.Y, explodePos.Z)

                If explosion_force <> 0 Then
                    ' The built-in explosion sound is used only when no custom explosionSound
                    ' played, which avoids a doubled sound.
                    World.AddExplosion(explodePos, ExplosionType.Rocket, explosion_force * 10, explosionSound = "", (explosion_size > 0), explosion_force)

                    ' The push radius scales with force: a force of 2 gives a radius of 10 units.
                    Dim explosion_distance As Double = 5 * explosion_force
                    For Each p As Ped In World.GetPeds(explodePos, explosion_distance)
                        If Not p Is Nothing Then
                            ' Peds lose balance for 3000×force and are pushed away from the blast
                            ' centre with a strength equal to the radius.
                            p.Euphoria.BodyBalance.Start(3000 * explosion_force)
                            p.ApplyForce(Vector3.Normalize(p.Position - explodePos) * explosion_distance, Vector3.WorldNorth * explosion_force) 'manual push
                        End If
                    Next
                    For Each veh As Vehicle In World.GetVehicles(explodePos, explosion_distance)
                        If Not veh Is Nothing Then veh.ApplyForce(Vector3.Normalize(veh.Position - explodePos) * explosion_distance, Vector3.WorldNorth * explosion_force)
                    Next
                End If
            End If
        Else
            ' An idle rocket keeps its counter at zero so the next shot starts with a fresh
            ' timeout.
            timeOutCounter = 0
        End If
    End Sub
End Class
