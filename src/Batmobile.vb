Imports GTA
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Most timers count down by Interval, but grenade, smoke and message timers use fixed steps per
''' call. Several steps call Wait and block the whole script while they run.
''' </summary>
Public Class Batmobile
    Inherits Script

#Region "Attributes"
    Private bModOK As Boolean
    Private bModLoaded As Boolean
    Private mMenu As Menuz
    Private OH As ObjectsHandler  ''The objects handler

    Private gunMode As Short  ''0 - minigun; 1 - rocket; 2 - bomb
    ''' <summary>
    ''' The vehicle that grenades, miniguns, rockets and flames attach to. It follows whichever car
    ''' of the Batmobile model the player is in.
    ''' </summary>
    Private lastCar As Vehicle  ''Only to handle change of car
    Private theBatmobile As Vehicle  ''The Batmobile
    Private theBatmobileBlip As Blip  ''Blip for the car
    Private theBatmobileDriver As Ped  ''Batmobile driver
    Private theBatmobileHidden As Boolean  ''If the Batmobile is hidden from map
    Private theBatmobileComing As Boolean  ''If the Batmobile is comming by driver
    ''' <summary>
    ''' Counted down by Interval. Zero forces an immediate re-task.
    ''' </summary>
    Private theBatmobileTimeRetask As Double  ''Time to take car to player, if in comming mode

    Private timeWaitThrowFlamesAgain As Double  ''Time to throw flames again
    Private timeThrowFlamesGenerateFire As Double  ''Time to generate fire

    Private animSetCarIdle As AnimationSet  ''Anim set on car
    Private animSetCarConv As AnimationSet  ''Anim conv with nothing
    Private Shared mGrenade As Model

    Private sCarModel As String
    Private mCarModel As Model  ''The car model
    Private timeCheckCar As Double  ''A timer to check things about the car

    Private timeEnteringCar As Double

    ''' <summary>
    ''' Passed ByRef to TGrenade.attach, which flips its sign on every attach.
    ''' </summary>
    Private grenadesStep As Short  ''This var is used to know if the grenade is in the left or is in the right or muzzle or whatever

    Private propelerFXSize As Double  ''If the propeller effect no large and bluring

    Private hkDropGrenades As Keys  ''Hotkey to drop grenades
    Private hkReleaseSmoke As Keys  ''Hotkey to release smoke
    Private hkMinigun As Keys  ''Hotkey to switch to minigun
    Private hkRocket As Keys  ''Hotkey to switch to rocket
    Private hkThrowFlames As Keys  ''Hotkey to throw flames
    Private hkCallBatmobile As Keys  ''Hotkey to call batmobile
    Private hkSwitchGun As Keys  ''Hotkey to switch gun

    Private bResetNormalCarBehavior As Boolean  ''If need reset the normal car behavior

    Private engineSoundID As Integer  ''Engine sound id
    Private engineSoundObject As GTA.Object  ''Engine sound object
    Private engineSoundDist As Double  ''Engine sound distance
    Private engineJetSoundID As Integer  ''Engine jet sound id
    Private engineJetAuxSoundID As Integer  ''Engine jet sound id
    Private engineJetSoundObject As GTA.Object  ''Engine jet sound object
    Private engineJetSoundDist As Double  ''Engine jet sound distance

    Private bPlayEngineSoundAux As Boolean  ''Play engine aux sound

    Private sBatmanModel As String  ''Batman model for Script Hook to load
    Private mBatmanModel As Model  ''Batman model loaded
    Private mPlayerModel As Model  ''Original player model
    Private clothesBack As ClothesBackup  ''A backup class to the original clothes

    Private timeScarePeds As Double  ''Time to scare peds
    Private scarePedPos As Vector3  ''position to scare peds from

    Private bBatmobileIndestructible As Boolean  ''Batmobile is indestructible or not
    Private bUpdateCarProofs As Boolean  ''If need to update car proofs

    Private bUseCustomRes As Boolean
    Private custom_height As Short
    Private custom_width As Short
    Private Shared width_Coef As Double
    Private Shared height_Coef As Double

#Region "Grenades"
    ''' <summary>
    ''' Life cycle: attach makes the grenade ready and hidden, release shows it and starts a 1000
    ''' countdown, and blowUp clears both flags before it is attached again.
    ''' </summary>
    Private Class TGrenade
        Public g As GTA.Object = Nothing  ''The grenade object
        Public timeOut As Double = 2000  ''This will regulate the time to explode after released
        Public autoExplode As Boolean = True  ''When release, it's going to explode by it self?

        Public ready As Boolean = False  ''If grenade is ready to release
        Public released As Boolean = False  ''If the grenade has been released
        Public leftOne As Boolean = False  ''If left or right

        Private glow As Boolean = False  ''On released, this var is used to throw weak corona

        Public attachOffset As Vector3  ''Offset for the grenade position


        Public Sub New()
        End Sub

        ''If the grenade object is null, then create it and return true for not null
        Function createObjects() As Boolean
            If g Is Nothing Then
                ' Created near the map origin, within 500 units, before it is first attached.
                g = World.CreateObject(mGrenade, Vector3.Zero.Around(500))
            End If
            Return (g IsNot Nothing)
        End Function

        ''If the car is inside the Batmobile, it's going to be attached
        Sub attach(ByRef attachStep As Short, v As Vehicle)
            If v IsNot Nothing Then
                g.AttachToVehicle(v, attachOffset, Vector3.Zero)
                ' attachStep only has its sign flipped for the caller, since it is passed ByRef.
                attachStep *= -1
                ready = True
                released = False
                ' Attached grenades stay invisible until they are released.
                g.Visible = False
            End If
        End Sub

        ''Release the grenade from the batmobile
        Sub release(v As Vehicle, bAutoExplode As Boolean)
            If ready AndAlso released = False Then
                Dim releaseSpeed As Vector3
                If leftOne Then
                    releaseSpeed = Vector3.Normalize(v.GetOffsetPosition(Vector3.RelativeLeft) - v.Position) * 2
                Else
                    releaseSpeed = Vector3.Normalize(v.GetOffsetPosition(Vector3.RelativeRight) - v.Position) * 2
                End If

                Me.g.Detach()
                Me.g.ApplyForce(releaseSpeed, Vector3.WorldNorth)
                Me.g.Visible = True
                ' WaitInCurrentScript(50) pauses the script once per grenade, so releasing all
                ' four blocks for about 200 ms.
                Game.WaitInCurrentScript(50)
                ready = False
                released = True
                ' A released grenade explodes after 1000, counted down by 10 per tick call, which
                ' is 100 calls. The field's 2000 default is replaced here.
                Me.timeOut = 1000
                myNative.playSoundFromObject("gm1_car_bomb_place_bomb_mt_beep", Me.g, -1)
            End If
        End Sub

        ''Tick to handle timeout explosion and blow up
        Sub tick(ByRef tmpStep As Short, v As Vehicle)
            If released AndAlso autoExplode Then
                If timeOut <= 0 Then
                    blowUp()
                    ' After exploding, the grenade is reattached to the given vehicle. If that
                    ' vehicle is Nothing, attach does nothing and the grenade stays unready.
                    attach(tmpStep, v)
                Else
                    timeOut -= 10
                    ' glow flips on every call, so the warning corona is drawn on every other
                    ' call.
                    glow = Not glow
                    If glow Then
                        myNative.drawCorona(g.Position, 5, 255, 0, 0)
                    End If
                End If
            End If
        End Sub

        ''Blow up the grenade
        Sub blowUp()
            World.AddExplosion(Me.g.Position, ExplosionType.Rocket, 100)
            ready = False
            released = False
        End Sub
    End Class

    Private Grenades As List(Of TGrenade)  ''The list of grenades

    ''Set a new grenade in the list
    Private tmpGrenade As TGrenade  ''This object is just to create the grenade and add it in the list, just to save some code lines and looks better
#End Region

#Region "Rockets"
    Private rocketLeft As Rocket  ''The two rocket objects
    Private rocketRight As Rocket  ''The two rocket objects

    ''' <summary>
    ''' All the vehicles nearby (200 float) - this is to find the best target
    ''' </summary>
    ''' <remarks></remarks>
    Private rocketTargets_Vehicles As List(Of Vehicle)  ''All the vehicles objets nearby (Batmobile function, used to find the vehicle to lock on)
    Private timeWaitSearchRocketTargets As Double  ''Wait time to search again for targets
    Private rocketTarget As Vehicle  ''The vehicle the Batmobile is targeting

    Private rocketBase_left As GTA.Object  ''The object base, to confere ir really beautiful and realistic
    Private rocketBase_right As GTA.Object  ''The object base, to confere ir really beautiful and realistic
    ''' <summary>
    ''' X ranges from about 1 when retracted to 1.25 when extended.
    ''' </summary>
    Private rocketBase_Attach As Vector3  ''The attach positions for the objet base
    Private rocket_Attach As Vector3  ''The main attach for the rockets

    Private timeWaitShootRocketAgain As Double  ''Time to wait for rockets
    Private rocketLaunchStep As Short  ''1 is the left one, 2 the right one
    ''' <summary>
    ''' Do a list of the vehicles that can be locked again, and decide the one to lock
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub rocketTargetingTick()
        ' The candidate list is rebuilt every 250 ms and reused in between. Vehicles that stop
        ' existing meanwhile are skipped by the Exists check below.
        If timeWaitSearchRocketTargets <= 0 Then
            timeWaitSearchRocketTargets = 250
            rocketTargets_Vehicles.Clear()

            For Each veh As Vehicle In World.GetVehicles(Player.Character.Position, 200) ''Near vehicles
                If Exists(veh) AndAlso veh <> Player.Character.CurrentVehicle Then  ''Don't lock the Batmobile and don't lock on nothing
                    rocketTargets_Vehicles.Add(veh)  ''Add the vehicle to the list
                End If
            Next
        Else
            timeWaitSearchRocketTargets -= Interval
        End If

        ' For each candidate, the point on the camera ray at the vehicle's own distance is
        ' computed. The vehicle is locked when it lies within 4 units of that point and is more
        ' than 15 units from the camera. For example, a car 60 units away counts only if it sits
        ' within 4 units of the spot 60 units straight along the camera direction.
        rocketTarget = Nothing
        ' The first qualifying vehicle in list order wins, not the one nearest the crosshair.
        For Each vehTarget As Vehicle In rocketTargets_Vehicles
            If Exists(vehTarget) Then
                Dim ds As Double = vehTarget.Position.DistanceTo(Game.CurrentCamera.Position)  ''Distance from camera
                Dim tmpPos As Vector3 = Game.CurrentCamera.Position + Game.CurrentCamera.Direction * ds  ''The position on the points, real camera position
                If ds > 15 Then
                    If vehTarget.Position.DistanceTo(tmpPos) < 4 Then
                        rocketTarget = vehTarget
                        Exit For
                    End If
                End If
            End If
        Next

        If Exists(rocketTarget) Then
            myNative.drawTargetHUD(Nothing, rocketTarget, 255, 210, 0)
        End If
    End Sub

    ''' <summary>
    ''' Moves the rocket bases in and out and launches the rockets
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub rocketsTick()
        ' lastCar is pushed into both rockets on every call, so they attach to whichever Batmobile
        ' the player is in now.
        If Exists(rocketLeft) AndAlso Exists(rocketRight) Then
            rocketLeft.vehicleToAttach = lastCar
            rocketRight.vehicleToAttach = lastCar

            If timeWaitShootRocketAgain > 0 Then
                timeWaitShootRocketAgain -= Interval
            End If

            If gunMode = 1 Then
                ' The bases slide out by 0.025 per call up to 1.25, which takes 10 calls from the
                ' retracted 1. Firing sits in the ElseIf, so no rocket launches until the bases
                ' are fully out.
                If rocketBase_Attach.X < 1.25 Then  ''Rocket bases going out
                    rocketBase_Attach.X += 0.025
                    If rocketBase_Attach.X > 1.25 Then
                        rocketBase_Attach.X = 1.25
                    End If
                    Native.Function.Call("ATTACH_OBJECT_TO_CAR", rocketBase_left, lastCar, False, rocketBase_Attach.X, rocketBase_Attach.Y, rocketBase_Attach.Z, 0, Helper.DegreeToRadian(90), Helper.DegreeToRadian(180))
                    Native.Function.Call("ATTACH_OBJECT_TO_CAR", rocketBase_right, lastCar, False, rocketBase_Attach.X * -1, rocketBase_Attach.Y, rocketBase_Attach.Z, 0, Helper.DegreeToRadian(90), 0)
                ElseIf Game.isGameKeyPressed(GameKey.Attack) AndAlso timeWaitShootRocketAgain <= 0 Then
                    If rocketLeft.launched = False AndAlso rocketLaunchStep = 1 Then
                        If Exists(rocketTarget) Then
                            rocketLeft.setTarget_Vehicle(rocketTarget)
                        Else
                            ' Without a lock, the rocket heads for a point 100 units out along the
                            ' camera direction, with the pitch offset by 5 degrees.
                            Dim camRot As Vector3 = Game.CurrentCamera.Rotation
                            camRot.X += 5
                            rocketLeft.setTarget_Vector(Game.CurrentCamera.Position + Helper.RotationToDirection(camRot) * 100)
                        End If
                        ' safeDist follows the car's speed, with a floor of 3.
                        rocketLeft.safeDist = lastCar.Speed
                        If rocketLeft.safeDist < 3 Then
                            rocketLeft.safeDist = 3
                        End If
                        rocketLeft.shoot(lastCar.Position)
                        rocketLeft.r.ApplyForce(Vector3.WorldUp * 3)
                        ' Me.Wait(100) pauses this whole script during the launch, so every other
                        ' tick step is delayed by it as well.
                        Me.Wait(100)
                        timeWaitShootRocketAgain = 200
                        myNative.playSound("anim_taxi_driver_push_button_b", -1)
                        rocketLaunchStep = 2
                        scarePeds()
                    ElseIf rocketRight.launched = False Then
                        If Exists(rocketTarget) Then
                            rocketRight.setTarget_Vehicle(rocketTarget)
                        Else
                            Dim camRot As Vector3 = Game.CurrentCamera.Rotation
                            camRot.X += 5
                            rocketRight.setTarget_Vector(Game.CurrentCamera.Position + Helper.RotationToDirection(camRot) * 100)
                        End If
                        rocketRight.safeDist = lastCar.Speed
                        If rocketRight.safeDist < 3 Then
                            rocketRight.safeDist = 3
                        End If
                        rocketRight.shoot(lastCar.Position)
                        rocketRight.r.ApplyForce(Vector3.WorldUp * 3)
                        Me.Wait(100)
                        timeWaitShootRocketAgain = 200
                        myNative.playSound("anim_taxi_driver_push_button_b", -1)
                        rocketLaunchStep = 1
                        scarePeds()
                    ElseIf rocketLaunchStep = 2 Then
                        rocketLaunchStep = 1
                    End If
                End If

                ' Unlaunched rockets are reattached on every call so they follow the bases as they
                ' move. They sit 0.1, 0.22 and -0.05 from the base, with X mirrored for the right
                ' side.
                If rocketLeft.launched = False Then
                    Native.Function.Call("ATTACH_OBJECT_TO_CAR", rocketLeft.r, lastCar, False, rocketBase_Attach.X + 0.1, rocketBase_Attach.Y + 0.22, rocketBase_Attach.Z - 0.05, 0, 0, 0)
                End If
                If rocketRight.launched = False Then
                    Native.Function.Call("ATTACH_OBJECT_TO_CAR", rocketRight.r, lastCar, False, (rocketBase_Attach.X + 0.1) * -1, rocketBase_Attach.Y + 0.22, rocketBase_Attach.Z - 0.05, 0, 0, 0)
                End If

                rocketTargetingTick()
            ElseIf rocketBase_Attach.X > 1 Then  ''Rocket bases going in
                rocketBase_Attach.X -= 0.025
                Native.Function.Call("ATTACH_OBJECT_TO_CAR", rocketBase_left, lastCar, False, rocketBase_Attach.X, rocketBase_Attach.Y, rocketBase_Attach.Z, 0, Helper.DegreeToRadian(90), Helper.DegreeToRadian(180))
                Native.Function.Call("ATTACH_OBJECT_TO_CAR", rocketBase_right, lastCar, False, rocketBase_Attach.X * -1, rocketBase_Attach.Y, rocketBase_Attach.Z, 0, Helper.DegreeToRadian(90), 0)

                If rocketLeft.launched = False Then
                    Native.Function.Call("ATTACH_OBJECT_TO_CAR", rocketLeft.r, lastCar, False, rocketBase_Attach.X + 0.1, rocketBase_Attach.Y + 0.22, rocketBase_Attach.Z - 0.05, 0, 0, 0)
                End If
                If rocketRight.launched = False Then
                    Native.Function.Call("ATTACH_OBJECT_TO_CAR", rocketRight.r, lastCar, False, (rocketBase_Attach.X + 0.1) * -1, rocketBase_Attach.Y + 0.22, rocketBase_Attach.Z - 0.05, 0, 0, 0)
                End If
            End If
        End If
    End Sub
#End Region

    Private Shared myNative As New SomeNativeCalls  ''To call natives

#Region "Smoke places"
    ''This class is used to save the smoke places and its informations
    Private Class TSmokePlaces
        Public pos As Vector3  ''Position
        Public round As Double = 4  ''Round number
        Public duration As Double = 5000  ''Duration
        Private bombaFXIDAux As Integer = 0  ''Id for smoke FX, to stop
        Private timeReloadPeds As Double = 0  ''Time to syncronize peds with area (inside the list)
        Private pedsList As New List(Of Ped)  ''Peds that are inside the place
        Private fleeingPeds As New List(Of Ped)  ''Peds fleeing


        ''New of the class, (posx, posy, posz)
        Public Sub New(pPos As Vector3, pRound As Double)
            pos = pPos
            round = pRound
            bombaFXIDAux = myNative.startPTFX("water_carwash_mist", pos, Vector3.Zero, round)
        End Sub

        ''A tick for the smoke place, reducing the duration of the smoke place
        Public Sub tick()
            ' duration drops by 10 per tick call, not by the script interval, so 5000 lasts 500
            ' calls. The equality checks below only hit because whole steps of 10 from 5000 land
            ' exactly on 4500, 4000 and 3500. A start value that is not a multiple of 10 would
            ' skip the growth steps.
            duration -= 10

            ' A zero pos marks the place as finished, and smokeTick removes it on a later call.
            If duration <= 0 Then
                myNative.stopPTFX(bombaFXIDAux)
                pos = Vector3.Zero
            ElseIf duration = 4500 Then
                myNative.stopPTFX(bombaFXIDAux)
                round = 2
                bombaFXIDAux = myNative.startPTFX("water_carwash_mist", pos, Vector3.Zero, round)
            ElseIf duration = 4000 Then
                myNative.stopPTFX(bombaFXIDAux)
                round = 4
                bombaFXIDAux = myNative.startPTFX("water_carwash_mist", pos, Vector3.Zero, round)
            ElseIf duration = 3500 Then
                myNative.stopPTFX(bombaFXIDAux)
                round = 7
                bombaFXIDAux = myNative.startPTFX("water_carwash_mist", pos, Vector3.Zero, round)
            End If
        End Sub
    End Class

    Private Shared smokePlacesList As New List(Of TSmokePlaces)  ''List of smoke places
    Private Shared tmpSmokePlace As TSmokePlaces  ''This object is just to create the smoke place and add it in the list, just to save some code lines and looks better
    Private releasingSmokeTime As Double  ''Time to release smoke
    Private timePlayerIgnored As Double  ''Time to player be ignored by the people

    ''' <summary>
    ''' Creates the smoke places while releasing smoke, ticks them and makes the player ignored inside the smoke
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub smokeTick()
        If releasingSmokeTime > 0 Then
            releasingSmokeTime -= 10
            ' releasingSmokeTime counts down from 1000 by 10 per call, so a place is added at 900,
            ' 800 and so on down to 0. The cap of 5 counts places still active from earlier
            ' releases, so no more than five ever exist at once.
            If releasingSmokeTime Mod 100 = 0 AndAlso smokePlacesList.Count < 5 Then
                tmpSmokePlace = New TSmokePlaces(Me.lastCar.Position.ToGround, 1)
                smokePlacesList.Add(tmpSmokePlace)
            End If
        End If

        For Each sp As TSmokePlaces In smokePlacesList
            If sp.pos = Vector3.Zero Then  ''Smoke place is over, remove it
                ' Removing an item inside For Each would break the enumeration, so only the first
                ' finished place is removed per call and the loop stops there. The remaining
                ' places are not ticked on that call.
                smokePlacesList.Remove(sp)
                Exit For
            End If
            sp.tick()
            ' Only places grown past the starting size 1 hide the player. With round 7 the player
            ' is hidden within 7 * 2.5 = 17.5 units.
            If sp.round > 1 Then
                If Player.Character.Position.DistanceTo(sp.pos) < sp.round * 2.5 Then
                    timePlayerIgnored = 1000
                End If
            End If
        Next

        ' timePlayerIgnored is refreshed to 1000 on every call while the player stands in a grown
        ' smoke place. Being ignored therefore ends about 1000 ms after leaving the last one.
        If timePlayerIgnored > 0 Then
            timePlayerIgnored -= Interval
            If timePlayerIgnored <= 0 Then
                Player.IgnoredByEveryone = False
            Else
                Player.IgnoredByEveryone = True
            End If
        End If
    End Sub
#End Region

#Region "MiniGun"
    ''This is where all the weapon script begins
    Private Class TMinigun
        Private minigun As GTA.Object = Nothing  ''The weapon used
        Public car As Vehicle = Nothing  ''The object where the weapon is attached

        Public attachOffset As Vector3  ''The attach offset

        Private baseRot As Vector3  ''The rotation
        Private backRot As Vector3  ''Storing previous rotation to restore
        Public MGRot As Vector3  ''The base rot of the minigun (fix I used for missplacing minigun OR... don't worry hehe)

        Public playingRotSound As Boolean = False  ''If is playing the rot sound
        Private rotSoundID As Integer = 0  ''Sound ID
        Public bPlaySound As Boolean = False

        Public pitchFix As Double = 0  ''Just a fix for the pitch

        Public bulletDamage As Short = 100  ''Bullet damage

        Public Function createObjects()
            If minigun Is Nothing Then
                minigun = World.CreateObject("w_mp5", Vector3.Zero.Around(1000))
            End If
            Return (minigun IsNot Nothing)
        End Function

        ''Stop the turning sound and set the idle model
        Sub idle()
            ' rotSoundID starts at 0, so this branch always runs on the first call. It fetches a
            ' sound ID and does the first attach.
            If playingRotSound OrElse rotSoundID = 0 Then
                playingRotSound = False
                If rotSoundID = 0 Then
                    rotSoundID = myNative.getSoundID
                End If
                If rotSoundID <> 0 Then
                    myNative.stopSound(rotSoundID)
                End If
                attach()
            End If
        End Sub

        ''Force the attach (if minigun lost collision, we need to reattach)
        Sub attach()
            ' Reattaching with the stored offset and MGRot is also how the raise and lower steps
            ' in miniGunsTick take effect.
            Native.Function.Call("ATTACH_OBJECT_TO_CAR", Me.minigun, Me.car, False, Me.attachOffset.X, Me.attachOffset.Y, Me.attachOffset.Z, Me.MGRot.X, Me.MGRot.Y, Me.MGRot.Z)
        End Sub

        ''Aim the minigun according to the direction
        Sub aimAt(dir As Vector3)
            Dim rot As Vector3 = Helper.DirectionToRotation(dir, 0)  ''The new rotation
            ' Pitch is zeroed and the stored Y is kept, so aiming only turns the gun left and
            ' right.
            rot.X = 0
            rot.Y = Me.MGRot.Y  ''Saving the rot y, for preward and backward
            ' rot.Z is turned from a world heading in degrees into an angle relative to the car,
            ' plus 90, then converted to radians for the attach native. For example, camera
            ' heading 30 and car heading 10 give 110 degrees, about 1.92 radians.
            rot.Z = Helper.DegreeToRadian(rot.Z - car.Rotation.Z + 90)  ''Set the rot z, to facing forward
            MGRot = rot  ''Set new rotation

            Native.Function.Call("ATTACH_OBJECT_TO_CAR", Me.minigun, Me.car, False, Me.attachOffset.X, Me.attachOffset.Y, Me.attachOffset.Z, rot.X, rot.Y, rot.Z)

            ''Checking sound for rotation
            If Me.playingRotSound = False Then
                Me.playingRotSound = True
            End If
        End Sub

        ''Timer for shooting the weapon
        Dim timer As DateTime = Now

        ''Shoot the minigun according to the direction
        Sub shoot(dir As Vector3)
            If Now.Subtract(timer).TotalMilliseconds > 30 Then  ''Time between the shootings (just to avoid a fast looped shooting)
                timer = Now

                dir.Z += Me.pitchFix  ''Some fix for pitch
                Dim rot As Vector3 = Helper.DirectionToRotation(dir, 0)  ''Rotation
                Dim dirToCentralize As Double = rot.X - Game.LocalPlayer.Character.CurrentVehicle.Rotation.X  ''Direction to centralize the pitch while shooting

                ' When the shot points more than 2 below the car's pitch, rot.X is held at the
                ' car's pitch minus 2.6. dir is then rebuilt from rot, so the bullet and the
                ' tracer both keep to the clamp.
                If dirToCentralize < -2 Then  ''If looking direction pitch is positive, do control
                    rot.X = Game.LocalPlayer.Character.CurrentVehicle.Rotation.X - 2.6
                End If
                dir = Helper.RotationToDirection(rot)

                Dim vMinigunRay As Vector3 = Me.minigun.Position + Vector3.WorldUp * 0.3F + dir  ''Vector to generate ray - start
                ' Within 16 degrees of the car's heading, the ray start moves 3 more units along
                ' dir.
                If Math.Abs(rot.Z - Game.LocalPlayer.Character.CurrentVehicle.Rotation.Z) < 16 Then ''If is facing forward, increase the bullet initial position
                    vMinigunRay = vMinigunRay + dir * 3  ''We need to push more the bullet for a good looking position
                End If

                ' The tracer starts 3 units along dir from the gun. The bullet ray runs from 0.3
                ' above the gun plus one unit along dir to a point 100 units out.
                Dim vMinigunShot As Vector3 = Me.minigun.Position + dir * 3  ''Just to start the ray a little behind the minigun
                Dim vMinigunDir As Vector3 = Me.minigun.Position + dir * 100  ''Just a point in the minigun direction, to generate the ray

                myNative.triggerPTFX("wpn_bullet_trace", vMinigunShot, New Vector3(-90 + rot.X, 0, rot.Z), 3)
                myNative.triggerPTFXOnObject("muz_minigun", Me.minigun, New Vector3(0.4, 0.015, 0.1), New Vector3(0, 0, -90), 0.15)

                Native.Function.Call("FIRE_SINGLE_BULLET", vMinigunRay.X, vMinigunRay.Y, vMinigunRay.Z, vMinigunDir.X, vMinigunDir.Y, vMinigunDir.Z, Me.bulletDamage)

                myNative.playSoundFromPos("heli_minigun_shot", vMinigunRay, -1)  ''The shot noise
            End If
        End Sub
    End Class

    ''The miniguns
    Private miniGun_left As TMinigun
    Private miniGun_right As TMinigun

    ''' <summary>
    ''' Raises, aims and shoots the miniguns, or lowers them when another weapon is selected
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub miniGunsTick()
        If Exists(miniGun_left) AndAlso Exists(miniGun_right) Then
            If gunMode = 0 Then
                miniGun_left.aimAt(Game.CurrentCamera.Direction)
                miniGun_right.aimAt(Game.CurrentCamera.Direction)
                ' Both guns rise by 0.025 per call up to 0.25 and can only fire once fully up. The
                ' right gun copies the left one's height so both move together.
                If miniGun_left.attachOffset.Z < 0.25 Then  ''Miniguns going up
                    miniGun_left.attachOffset.Z += 0.025
                    If miniGun_left.attachOffset.Z > 0.25 Then
                        miniGun_left.attachOffset.Z = 0.25
                    End If
                    miniGun_right.attachOffset.Z = miniGun_left.attachOffset.Z
                ElseIf Game.isGameKeyPressed(GameKey.Attack) Then
                    miniGun_left.shoot(Game.CurrentCamera.Direction)
                    miniGun_right.shoot(Game.CurrentCamera.Direction)
                    scarePeds()
                End If
            ElseIf miniGun_left.attachOffset.Z > 0 Then  ''Miniguns going down
                miniGun_left.attachOffset.Z -= 0.025
                If miniGun_left.attachOffset.Z < 0 Then
                    miniGun_left.attachOffset.Z = 0
                End If
                miniGun_right.attachOffset.Z = miniGun_left.attachOffset.Z
                miniGun_left.attach()
                miniGun_right.attach()
            End If
        End If
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Reads the settings, builds the menu, creates the helpers and the world objects, and
    ''' hands the events to their handlers.
    ''' </summary>
    Public Sub New()
        Me.Interval = 10
        hkCallBatmobile = [Enum].Parse(GetType(Keys), settingsGetString("hkCallBatmobile", "general", "B"), True)
        hkSwitchGun = [Enum].Parse(GetType(Keys), settingsGetString("hkSwitchGun", "general", "X"), True)
        hkMinigun = [Enum].Parse(GetType(Keys), settingsGetString("hkMinigun", "general", "D1"), True)
        hkRocket = [Enum].Parse(GetType(Keys), settingsGetString("hkRocket", "general", "D2"), True)
        hkDropGrenades = [Enum].Parse(GetType(Keys), settingsGetString("hkDropGrenades", "general", "D3"), True)
        hkThrowFlames = [Enum].Parse(GetType(Keys), settingsGetString("hkThrowFlames", "general", "Z"), True)
        hkReleaseSmoke = [Enum].Parse(GetType(Keys), settingsGetString("hkReleaseSmoke", "general", "C"), True)
        sCarModel = settingsGetString("sCarModel", "general", "INFERNUS")
        sBatmanModel = settingsGetString("sBatmanModel", "general", "M_Y_MULTIPLAYER")
        bBatmobileIndestructible = (settingsGetString("bBatmobileIndestructible", "general", "1") = "1")
        bUseCustomRes = (settingsGetString("bUseCustomRes", "general", "0") = "1")
        custom_width = settingsGetString("custom_width", "general", "1680")
        custom_height = settingsGetString("custom_height", "general", "1050")
        Settings.Save()  ''Writes in the options that were missing

        mCarModel = New Model(sCarModel)
        mBatmanModel = New Model(sBatmanModel)
        mPlayerModel = Player.Model
        mGrenade = New Model("w_grenade")
        animSetCarIdle = New AnimationSet("veh@std")
        animSetCarConv = New AnimationSet("veh@low_conv")

        ''The drawing is laid out for a 1680 x 1050 screen
        If bUseCustomRes Then
            width_Coef = custom_width / 1680
            height_Coef = custom_height / 1050
        Else
            width_Coef = Game.Resolution.Width / 1680
            height_Coef = Game.Resolution.Height / 1050
        End If

        mMenu = New Menuz("Batmobile", Player)
        mMenu.width_Coef = width_Coef
        mMenu.height_Coef = height_Coef
        mMenu.addItem("call", "Call the Batmobile", "")
        mMenu.addItem("gun", "Switch gun: ", "Minigun")
        mMenu.addItem("flames", "Throw flames", "")
        mMenu.addItem("smoke", "Release smoke", "")
        mMenu.addItem("tires", "Fix tires", "")
        mMenu.addItem("model", "Change player model", "")
        mMenu.addItem("indestructible", "Indestructible: ", bBatmobileIndestructible)
        mMenu.addItem("close", "Close", "")
        bModOK = True

        OH = New ObjectsHandler
        OH.createObjects()
        clothesBack = New ClothesBackup
        Grenades = New List(Of TGrenade)
        rocketTargets_Vehicles = New List(Of Vehicle)
        rocketLeft = New Rocket("cj_rpg_rocket", 1000, Vector3.Zero.Around(1000))
        rocketLeft.OH = OH
        OH.hideObject(rocketLeft.r)
        rocketRight = New Rocket("cj_rpg_rocket", 1000, Vector3.Zero.Around(1000))
        rocketRight.OH = OH
        OH.hideObject(rocketRight.r)
        rocketBase_left = World.CreateObject("w_rocket", Vector3.Zero.Around(1000))
        rocketBase_right = World.CreateObject("w_rocket", Vector3.Zero.Around(1000))
        OH.hideObject(rocketBase_left)
        OH.hideObject(rocketBase_right)
        rocketBase_Attach.X = 1  ''Retracted
        rocketLaunchStep = 1

        engineSoundObject = World.CreateObject("cj_dart_1", Vector3.Zero.Around(300) + Vector3.WorldDown * 100)
        engineSoundObject.Collision = False
        engineSoundObject.FreezePosition = True
        engineSoundObject.Visible = False
        engineJetSoundObject = World.CreateObject("cj_dart_1", Vector3.Zero.Around(300) + Vector3.WorldDown * 100)
        engineJetSoundObject.Collision = False
        engineJetSoundObject.FreezePosition = True
        engineJetSoundObject.Visible = False
        engineSoundDist = 50
        engineJetSoundDist = 20

        AddHandler Tick, AddressOf general_tick
        AddHandler MyBase.KeyDown, AddressOf keyDown
        AddHandler MyBase.KeyUp, AddressOf keyUp
        AddHandler PerFrameDrawing, AddressOf GraphicsEventHandler
        AddHandler ConsoleCommand, AddressOf console_CMD
        BindScriptCommand("show", AddressOf mainMenuShow)
        BindScriptCommand("close", AddressOf mainMenuClose)
        bModLoaded = True
    End Sub

#Region "Batman stuff"
    ''' <summary>
    ''' Reports a show command to the main menu
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub mainMenuShow(sender As Script, Parameter As ObjectCollection)
        mMenu.Show()
    End Sub

    ''' <summary>
    ''' Reports a close command to the main menu
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub mainMenuClose(sender As Script, Parameter As ObjectCollection)
        mMenu.Hide()
    End Sub

    Private Class TDisplayMsg
        Private sMsg As String = ""
        Private time As Double = 3000
        Private timeCount As Double = 0

        Private bDisplay As Boolean = False
        Private x As Short

        ''' <summary>
        ''' Allow to show the message on screen for one time
        ''' </summary>
        ''' <param name="sMessage">The message to show</param>
        ''' <param name="display_time">Time to display</param>
        ''' <remarks></remarks>
        Public Sub Display(sMessage As String, Optional display_time As Double = 3000)
            bDisplay = False
            time = display_time
            timeCount = 0
            sMsg = sMessage + "    "
            ' A blank or whitespace-only message turns the display off.
            bDisplay = (sMsg.Trim.Length > 0)
            ' The text is centred on x 840 at about 10 units per character. For example, a
            ' 20-character message starts at 840 - 100 = 740. The four appended spaces are trimmed
            ' before measuring.
            x = 840 - (sMsg.Trim.Length / 2 * 10)
        End Sub

        ''' <summary>
        ''' Ticks the display message to show on screen GraphicsEventArgs e - Used in a event method
        ''' </summary>
        ''' <param name="e">Graphics event</param>
        ''' <remarks></remarks>
        Public Sub Tick(e As GraphicsEventArgs)
            If bDisplay AndAlso sMsg.Length > 0 Then
                If timeCount < time Then
                    ' timeCount rises by 20 per draw call, not by real time, so the default 3000
                    ' lasts 150 draws.
                    timeCount += 20
                    drawTextWithEffect(e, sMsg, x, 950)
                End If
            End If
        End Sub
    End Class

    Private Shared DisplayMessage As New TDisplayMsg()

    ''' <summary>
    ''' Get a setting from ini file. If the setting won't be create it - providing a default value
    ''' </summary>
    ''' <param name="sOption">The option required</param>
    ''' <param name="sCategory">The category required - default blank</param>
    ''' <param name="sDefault">The default value - default blank</param>
    ''' <returns>the setting value</returns>
    ''' <remarks></remarks>
    Private Function settingsGetString(sOption As String, sCategory As String, sDefault As String) As String
        ' The sentinel value detects a missing key, which is then written with the default.
        ' Nothing here saves the file.
        If Settings.GetValueString(sOption, sCategory, "-666.666.666") = "-666.666.666" Then
            Settings.SetValue(sOption, sCategory, sDefault)
        End If
        Return Settings.GetValueString(sOption, sCategory, "")
    End Function

    ''' <summary>
    ''' Writes a message on the screen
    ''' </summary>
    ''' <param name="smsg">The message required to be displayed on screen</param>
    ''' <param name="time">The time that the message will be displayed on the screen</param>
    ''' <remarks></remarks>
    Public Shared Sub msg(smsg As String, time As Integer)
        DisplayMessage.Display(smsg, time)
    End Sub

    Private Sub msgEx(smsg As String, time As Integer)
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, time, 1)
    End Sub

    Private Sub keyDown(sender As Object, e As GTA.KeyEventArgs)
        If Me.bModOK AndAlso bModLoaded Then
            ' Menu entries by index: 0 calls the Batmobile, 1 switches gun, 2 throws flames, 3
            ' releases smoke, 4 fixes tires, 5 swaps the model, 6 toggles indestructible and 7
            ' closes. Entries 1 to 4 need the player in the Batmobile.
            If mMenu.bMenuON Then
                If mMenu.keydown(e.Key) Then
                    If mMenu.index = 0 Then
                        Me.callBatmobile()
                        Me.mMenu.Hide()
                    ElseIf mMenu.index = 5 Then
                        Me.msg("Changing model...", 3000)
                        ' The clothes backup is taken while still in the original model and
                        ' restored only after switching back to it.
                        If Player.Model.Hash = mPlayerModel.Hash Then
                            clothesBack.getClothesInfo(Player.Character)
                            Player.Model = mBatmanModel
                            mMenu.updateDescription("", "Restore player model")
                        Else
                            Player.Model = mPlayerModel
                            clothesBack.reloadClothesInfo(Player.Character)
                            mMenu.updateDescription("", "Change player model")
                        End If
                        Me.Wait(250)
                        Native.Function.Call("SET_ANIM_GROUP_FOR_CHAR", Player.Character, "move_player")
                        Me.msg("Model changed!", 2000)
                    ElseIf mMenu.index = 6 Then
                        bBatmobileIndestructible = Not bBatmobileIndestructible
                        ' If the player is in any vehicle, the proofs apply to it at once.
                        ' Otherwise bUpdateCarProofs defers them to checkItensToCreate.
                        If Me.Exists(Player.Character.CurrentVehicle) Then
                            If bBatmobileIndestructible Then
                                Player.Character.CurrentVehicle.MakeProofTo(True, True, True, True, True)
                                Player.Character.CurrentVehicle.CanBeDamaged = False
                                Player.Character.CurrentVehicle.CanBeVisiblyDamaged = False
                            Else
                                Player.Character.CurrentVehicle.MakeProofTo(True, True, False, False, False)
                                Player.Character.CurrentVehicle.CanBeDamaged = True
                                Player.Character.CurrentVehicle.CanBeVisiblyDamaged = True
                            End If

                            Me.bUpdateCarProofs = False
                        Else
                            Me.bUpdateCarProofs = True  ''We will update as soon as the player go in the Batmobile
                        End If

                        ' The setting is stored as "1" or "0" in the general section and saved
                        ' immediately.
                        If bBatmobileIndestructible Then
                            Settings.SetValue("bBatmobileIndestructible", "general", "1")
                        Else
                            Settings.SetValue("bBatmobileIndestructible", "general", "0")
                        End If
                        Settings.Save()
                        mMenu.updateAdditionalDescription("", bBatmobileIndestructible)
                    ElseIf mMenu.index = 7 Then
                        mMenu.Hide()
                    Else
                        If playerInBatmobile() Then
                            If mMenu.index = 1 Then
                                switchGun()
                            ElseIf mMenu.index = 2 Then
                                throwFlames()
                            ElseIf mMenu.index = 3 Then
                                releaseSmoke()
                            ElseIf mMenu.index = 4 Then
                                Player.Character.CurrentVehicle.FixTire(VehicleWheel.FrontLeft)
                                Player.Character.CurrentVehicle.FixTire(VehicleWheel.FrontRight)
                                Player.Character.CurrentVehicle.FixTire(VehicleWheel.RearLeft)
                                Player.Character.CurrentVehicle.FixTire(VehicleWheel.RearRight)
                                Me.msg("Tires fixed!", 2000)
                            End If
                        Else
                            Me.msg("You need to be inside the Batmobile to do this.", 2000)
                        End If
                    End If
                ElseIf e.Key = Keys.Back Then
                    mMenu.Hide()
                End If
            End If

            ' Hotkeys are also checked on a key press the menu has just handled. In this ElseIf
            ' chain, the first matching hotkey wins if two share a key.
            If playerInBatmobile() Then
                If e.Key = hkThrowFlames Then
                    throwFlames()
                ElseIf e.Key = hkMinigun Then
                    myNative.playSound("anim_taxi_driver_push_button_b", -1)
                    Me.gunMode = 0
                    Me.msg("Batmobile weapon system: Minigun", 2000)
                ElseIf e.Key = hkRocket Then
                    myNative.playSound("anim_taxi_driver_push_button_b", -1)
                    Me.gunMode = 1
                    Me.msg("Batmobile weapon system: Rocket", 2000)
                ElseIf e.Key = hkDropGrenades Then
                    myNative.playSound("anim_taxi_driver_push_button_b", -1)
                    Me.gunMode = 2
                    Me.msg("Batmobile weapon system: Bomb", 2000)
                ElseIf e.Key = hkSwitchGun Then
                    switchGun()
                ElseIf e.Key = hkReleaseSmoke Then
                    releaseSmoke()
                End If
            Else
                ' The call hotkey only works while alive and not already in the Batmobile.
                If Player.Character.Health > 0 AndAlso e.Key = hkCallBatmobile Then
                    Me.callBatmobile()
                End If
            End If
        End If
    End Sub

    Private Sub keyUp(sender As Object, e As GTA.KeyEventArgs)
        If Me.bModOK Then
        End If
    End Sub

    Private Sub releaseSmoke()
        myNative.playSound("anim_taxi_driver_push_button_b", -1)
        ' The cap of 5 is shared with smokeTick, so smoke can only be released again once some
        ' places have expired and been removed.
        If smokePlacesList.Count < 5 Then
            Me.Wait(50)

            myNative.triggerPTFXOnVehicle("shot_directed_steam", Player.Character.CurrentVehicle, New Vector3(0.9, 0.15, -0.2), New Vector3(0, 90, 0), 1)
            myNative.triggerPTFXOnVehicle("shot_directed_steam", Player.Character.CurrentVehicle, New Vector3(-0.9, 0.15, -0.2), New Vector3(0, -90, 0), 1)
            myNative.playSoundFromVehicle("shot_directed_steam", Player.Character.CurrentVehicle, -1)

            releasingSmokeTime = 1000
        Else
            msg("Recharging smoke...", 1000)
        End If
    End Sub

    Private Sub throwFlames()
        ''Throw flames and create fire
        If timeWaitThrowFlamesAgain <= 0 Then
            ' The 1000 cooldown also sets how long general_tick keeps spawning fire. The first
            ' wave comes after 100.
            timeWaitThrowFlamesAgain = 1000
            myNative.triggerPTFXOnVehicle("shot_directed_flame", lastCar, Vector3.RelativeBack * 2.2F + Vector3.RelativeBottom * 0.15F, New Vector3(90, 0, 0), 2)
            myNative.playSoundFromVehicle("shot_directed_flame", lastCar, -1)
            timeThrowFlamesGenerateFire = 100
            scarePeds()
        End If
    End Sub

    Private Sub switchGun()
        myNative.playSound("anim_taxi_driver_push_button_b", -1)
        Me.gunMode += 1
        If Me.gunMode > 2 Then
            Me.gunMode = 0
        End If

        If Me.gunMode = 0 Then
            Me.msg("Batmobile weapon system: Minigun", 2000)
            mMenu.updateAdditionalDescription("", "Minigun")
        ElseIf Me.gunMode = 1 Then
            Me.msg("Batmobile weapon system: Rocket", 2000)
            mMenu.updateAdditionalDescription("", "Rocket")
        ElseIf Me.gunMode = 2 Then
            Me.msg("Batmobile weapon system: Bomb", 2000)
            mMenu.updateAdditionalDescription("", "Bomb")
        End If
    End Sub

#Region "Handle Batmobile"
    Private Sub callBatmobile()
        If checkBatmobile() = False Then
            Me.msg("Error creating objects...", 2000)
            Exit Sub
        End If

        ' A second press while the car is still driving over skips the drive. Behind a fade, the
        ' car is dropped 10 units above the player and set on the nearest street, and the driver
        ' is hidden again.
        If Me.theBatmobileComing Then
            Game.FadeScreenOut(500, True)
            Try
                Me.Wait(200)
                OH.releaseVehicle(Me.theBatmobile, True, True)
                Me.theBatmobile.Position = Player.Character.Position + Vector3.WorldUp * 10
                Me.theBatmobile.PlaceOnNextStreetProperly()
                Me.theBatmobileDriver.Task.ClearAllImmediately()
                OH.hidePed(Me.theBatmobileDriver)
                Me.theBatmobileComing = False
                Me.msg("Batmobile ready.", 2000)
            Catch
                Me.msg("An error occurred...", 2000)
            End Try
            Game.FadeScreenIn(500)
        Else
            ' A drivable Batmobile that is shown on the map, upright and within 20 units is left
            ' where it is. Only the blip is restored.
            If Me.theBatmobileHidden = False AndAlso Native.Function.Call(Of Boolean)("IS_VEH_DRIVEABLE", Me.theBatmobile) Then ''If batmobile is on and next to player, don't bring it, just check
                If Me.theBatmobile.Position.DistanceTo(Player.Character.Position) <= 20 AndAlso Me.theBatmobile.isUpright Then
                    GoTo Ignore_Bring
                End If
            End If

            ' A car that is not drivable or is overturned is released and replaced by a newly
            ' created one.
            If Native.Function.Call(Of Boolean)("IS_VEH_DRIVEABLE", Me.theBatmobile) = False OrElse Me.theBatmobile.isUpright = False Then
                Me.theBatmobile.NoLongerNeeded()
                Me.theBatmobile = Nothing
                Me.theBatmobileBlip.Delete()
                If checkBatmobile() = False Then
                    Me.msg("Error creating objects...", 2000)
                    Exit Sub
                End If
            End If

            ' gunMode is reset to bombs every time the car is brought in.
            Me.gunMode = 2
            OH.releaseVehicle(Me.theBatmobile, True, True)
            ' The car is placed on a street within about 100 units and fully repaired before the
            ' driver is warped in.
            Me.theBatmobile.Position = World.GetNextPositionOnStreet(Player.Character.Position.Around(100))
            Me.theBatmobile.PlaceOnNextStreetProperly()
            Me.theBatmobile.isOnFire = False
            Native.Function.Call("FIX_CAR", Me.theBatmobile)
            Me.theBatmobile.Repair()
            Me.theBatmobile.Health = 1000
            Me.theBatmobile.EngineHealth = 1000
            Me.theBatmobile.PetrolTankHealth = 1000

            OH.releasePed(Me.theBatmobileDriver, True, False)
            Me.theBatmobileDriver.Task.ClearAllImmediately()
            myNative.setPedCollision(Me.theBatmobileDriver, True)
            Me.theBatmobileDriver.Position = Me.theBatmobile.Position + Vector3.WorldUp
            Me.theBatmobileDriver.FreezePosition = False
            Me.theBatmobileDriver.WarpIntoVehicle(Me.theBatmobile, VehicleSeat.Driver)
            Me.theBatmobileComing = True
            ' Zero makes general_tick give the driver its first route on the next call.
            Me.theBatmobileTimeRetask = 0
            Me.msg("Batmobile is coming, press again to skip.", 2000)
        End If
Ignore_Bring:
        Me.theBatmobileHidden = False
        If Me.Exists(Me.theBatmobileBlip) = False Then
            Me.theBatmobileBlip = Me.theBatmobile.AttachBlip()
            Me.theBatmobileBlip.Color = BlipColor.Yellow
            Me.theBatmobileBlip.Name = "Batmobile"
        End If
    End Sub

    Private Function checkBatmobile() As Boolean
        Dim tOut As Double

        ' Each creation loop tries at most 10 times, 100 ms apart, then gives up and returns
        ' false.
        tOut = 1000
        While Me.Exists(Me.theBatmobile) = False
            Me.msg("Setting up the Batmobile", 2000)
            ' theBatmobileHidden is only set when a new car had to be created, so an existing car
            ' keeps its current state.
            Me.theBatmobileHidden = True
            Me.theBatmobile = World.CreateVehicle(Me.mCarModel, World.GetNextPositionOnStreet(Player.Character.Position.Around(100)))
            Me.Wait(100)
            tOut -= 100
            If tOut <= 0 Then
                Exit While
            End If
        End While
        If tOut <= 0 Then
            Me.msg("Batmobile: An error occurred, try again.", 2000)
            Return False
        End If
        Me.theBatmobile.Color = GTA.ColorIndex.Black
        If Me.theBatmobileHidden Then
            OH.hideVehicle(Me.theBatmobile)
        End If

        tOut = 1000
        While Me.Exists(Me.theBatmobileDriver) = False
            Me.theBatmobileDriver = World.CreatePed(World.GetNextPositionOnPavement(Player.Character.Position.Around(30)))
            Me.Wait(100)
            tOut -= 100
            If tOut <= 0 Then
                Exit While
            End If
        End While
        If tOut <= 0 Then
            Me.msg("Batmobile: An error occurred, try again.", 2000)
            Return False
        End If
        If Me.Exists(Me.theBatmobileDriver) Then
            Me.theBatmobile.isRequiredForMission = True
            Me.theBatmobileDriver.Health = 100
            OH.hidePed(Me.theBatmobileDriver)
        End If

        tOut = 1000

        If tOut <= 0 Then
            Me.msg("Batmobile: An error occurred, try again.", 2000)
            Return False
        ElseIf Me.Exists(Me.theBatmobile) = False OrElse Me.Exists(Me.theBatmobileDriver) = False Then
            Return False
        End If
        Return True
    End Function
#End Region

#Region "General tick function: Animations, object creation and destroying, camera, etc..."
    Private Sub general_tick(sender As Object, e As System.EventArgs)
        If Me.bModOK AndAlso Me.bModLoaded Then
            mMenu.main_tick()  ''Menu main tick
            scarePedsTick()

            If Me.theBatmobileComing Then
                ' Within 15 units the driver performs temp action 6 for 2000 ms. Me.Wait(2000)
                ' blocks the whole script for that time, then the driver is hidden and the doors
                ' are unlocked.
                If Me.theBatmobile.Position.DistanceTo(Player.Character.Position) < 15 Then
                    Me.theBatmobileComing = False
                    Native.Function.Call("TASK_CAR_TEMP_ACTION", theBatmobileDriver, theBatmobile, 6, 2000)
                    Me.Wait(2000)
                    Me.theBatmobileDriver.Task.ClearAllImmediately()
                    OH.hidePed(Me.theBatmobileDriver)
                    Me.theBatmobile.DoorLock = DoorLock.None
                    Me.msg("The Batmobile is ready.", 2000)
                Else
                    ' The route is refreshed every 500 ms towards a street point just ahead of the
                    ' player. If that street point is more than 20 units off, a pavement point is
                    ' used instead.
                    If Me.theBatmobileTimeRetask <= 0 Then
                        Dim dest As Vector3
                        Me.theBatmobileTimeRetask = 500
                        dest = World.GetNextPositionOnStreet(Player.Character.Position + Player.Character.Direction)
                        If dest.DistanceTo(Player.Character.Position) > 20 Then
                            dest = World.GetNextPositionOnPavement(Player.Character.Position + Player.Character.Direction)
                        End If
                        ' The speed argument is 80 while the car is more than 40 units away and 20
                        ' when closer.
                        If Me.theBatmobile.Position.DistanceTo(Player.Character.Position) > 40 Then
                            Native.Function.Call("TASK_CAR_MISSION_COORS_TARGET", theBatmobileDriver, theBatmobile, dest.X, dest.Y, dest.Z, 4, 80.0, 3, 4, 10)
                        Else
                            Native.Function.Call("TASK_CAR_MISSION_COORS_TARGET", theBatmobileDriver, theBatmobile, dest.X, dest.Y, dest.Z, 4, 20.0, 3, 4, 10)
                        End If
                        ' The drivability check runs after tasking. A car that is no longer
                        ' drivable is dropped, so the next call creates a new one.
                        If Native.Function.Call(Of Boolean)("IS_VEH_DRIVEABLE", Me.theBatmobile) = False Then
                            Me.msg("The Batmobile is damaged, try again.", 2000)
                            Me.theBatmobile.NoLongerNeeded()
                            Me.theBatmobile = Nothing
                            Me.theBatmobileComing = False
                            Me.theBatmobileBlip.Delete()
                            Exit Sub
                        End If
                    Else
                        Me.theBatmobileTimeRetask -= Interval
                    End If
                End If
            End If

            smokeTick()

            If timeWaitThrowFlamesAgain > 0 Then
                timeWaitThrowFlamesAgain -= Interval
                ' Fires only spawn while the throw cooldown is still counting down, one wave per
                ' 100 of timeThrowFlamesGenerateFire.
                If timeThrowFlamesGenerateFire <= 0 Then
                    timeThrowFlamesGenerateFire = 100

                    For j As Short = 1 To 10 Step 2
                        ' j = 1, 3, 5, 7, 9 starts five fires at 5, 7, 9, 11 and 13 units behind
                        ' the car's position. Each is scattered within 1 unit and dropped to the
                        ' ground.
                        Dim v As Vector3 = Me.lastCar.Position - Me.lastCar.Direction * 4 - Me.lastCar.Direction * j
                        World.StartFire(v.Around(1).ToGround)
                    Next
                Else
                    Me.timeThrowFlamesGenerateFire -= Interval
                End If
            End If

            ' The checks below run every 400 ms, not on every tick.
            If Me.timeCheckCar <= 0 Then
                Me.timeCheckCar = 400
                If playerInBatmobile() Then
                    If Me.Exists(Me.theBatmobileBlip) Then
                        Me.theBatmobileBlip.Display = BlipDisplay.Hidden
                    End If

                    ' When CurrentVehicle is the Batmobile but the player is not counted as in a
                    ' vehicle, timeEnteringCar grows by Interval once per 400 ms check. On the
                    ' third check in a row the player is warped back into the driver seat.
                    If Player.Character.isInVehicle = False Then
                        Me.timeEnteringCar += Interval
                        If Me.timeEnteringCar > Interval * 2 Then
                            Player.Character.WarpIntoVehicle(Player.Character.CurrentVehicle, VehicleSeat.Driver)
                        End If
                    Else
                        If timeEnteringCar > 0 Then
                            Me.timeEnteringCar = 0
                        End If
                    End If
                    ''Batman objects
                    Me.checkItensToCreate()
                    ''Is in a Batmobile - avoid player go out
                    Player.Character.WillFlyThroughWindscreen = False
                    Player.Character.CanBeDraggedOutOfVehicle = False
                    Player.Character.MakeProofTo(True, False, False, False, False)

                    ' This flag makes the restore below run once after the player leaves.
                    Me.bResetNormalCarBehavior = True
                Else
                    If Me.bResetNormalCarBehavior Then
                        Me.bResetNormalCarBehavior = False
                        Player.Character.WillFlyThroughWindscreen = True
                        Player.Character.CanBeDraggedOutOfVehicle = True
                        Player.Character.MakeProofTo(False, False, False, False, False)
                        If Me.Exists(Me.theBatmobileBlip) Then
                            Me.theBatmobileBlip.Display = BlipDisplay.ArrowAndMap
                        End If
                    End If
                End If

                ' While the player is getting into any car of the Batmobile model, its doors are
                ' unlocked.
                If Player.Character.isGettingIntoAVehicle Then
                    If Player.Character.CurrentVehicle.Model.Hash = mCarModel.Hash Then
                        Player.Character.CurrentVehicle.DoorLock = DoorLock.None
                    End If
                End If
            Else
                Me.timeCheckCar -= Interval
            End If

            ' Each grenade ticks in its own Try, so one failing grenade doesn't stop the rest. The
            ' countdown also runs while the player is outside the car.
            For Each g As TGrenade In Me.Grenades
                Try
                    g.tick(Me.grenadesStep, Me.lastCar)
                Catch
                End Try
            Next

            If playerInBatmobile() Then  ''Player is in a batmobile
                If Player.Character.isSittingInVehicle(Player.Character.CurrentVehicle) Then  ''Player is really sitting
                    If Game.isGameKeyPressed(GameKey.Attack) Then
                        myNative.securePlayAnim(Player.Character, animSetCarIdle, "sit_drive", 8, CType(1280, AnimationFlags))
                        myNative.setAnimSpeed(Player.Character, Me.animSetCarIdle.Name, "sit_drive", 1)
                        myNative.setAnimPercent(Player.Character, Me.animSetCarIdle.Name, "sit_drive", 0.95)
                    End If
                    Me.miniGunsTick()
                    Me.engineFX()
                    Me.rocketsTick()
                    Me.grenadesTick()
                Else  ''If is not sitting then set it
                    If Player.Character.Animation.isPlaying(animSetCarIdle, "get_in_ds") Then
                        Dim lcar As Vehicle = Player.Character.CurrentVehicle
                        Player.Character.Task.ClearAllImmediately()
                        myNative.securePlayAnim(Player.Character, animSetCarConv, "get_in_ds", 8, AnimationFlags.None)
                        ' The entry animation is replayed from animSetCarConv, and the script
                        ' blocks in 10 ms waits until it passes 80 percent. The player is then
                        ' warped into the car captured before the tasks were cleared.
                        While Player.Character.Animation.isPlaying(animSetCarConv, "get_in_ds") AndAlso Player.Character.Animation.GetCurrentAnimationTime(animSetCarConv, "get_in_ds") < 0.8
                            Me.Wait(10)
                        End While
                        Player.Character.WarpIntoVehicle(lcar, VehicleSeat.Driver)
                    End If
                    Me.rocketTarget = Nothing
                End If
            Else
                ' A value below 50 means the sound objects may still be near the car. They are
                ' parked once, far below the map origin, and setting 50 stops this from repeating.
                If Me.engineSoundDist < 50 Then
                    Me.engineSoundDist = 50
                    Me.engineSoundObject.Collision = False
                    Me.engineSoundObject.Detach()
                    Me.engineSoundObject.FreezePosition = True
                    Me.engineSoundObject.Position = Vector3.Zero.Around(300) + Vector3.WorldDown * 100
                    Me.engineSoundObject.Visible = False

                    Me.engineJetSoundObject.Collision = False
                    Me.engineJetSoundObject.Detach()
                    Me.engineJetSoundObject.FreezePosition = True
                    Me.engineJetSoundObject.Position = Vector3.Zero.Around(300) + Vector3.WorldDown * 100
                    Me.engineJetSoundObject.Visible = False
                End If

                If Me.Exists(Me.miniGun_left) AndAlso Me.Exists(Me.miniGun_right) Then
                    ' Outside the Batmobile the miniguns snap to -0.25, below the 0 rest height
                    ' used when another weapon is selected.
                    If Me.miniGun_left.attachOffset.Z > -0.25 Then
                        Me.miniGun_left.attachOffset.Z = -0.25
                        Me.miniGun_right.attachOffset.Z = -0.25
                        Me.miniGun_left.attach()
                        Me.miniGun_right.attach()
                    End If
                End If

                Me.rocketTarget = Nothing
            End If

            ' Rockets are ticked on every call, so launched rockets keep flying after the player
            ' leaves the car.
            Me.rocketLeft.Tick()
            Me.rocketRight.Tick()
        End If
    End Sub

    ''' <summary>
    ''' Scare peds nearby existing and wanted level, as well as, create wanted - preparing function
    ''' </summary>
    ''' <remarks>This function will start the timer and set posistion where the investigation will occur</remarks>
    Private Sub scarePeds()
        ' Only a call with no timer running starts the 200 ms timer, and peds are later checked
        ' around the position captured by that call. Calls while the timer runs are ignored.
        If timeScarePeds <= 0 Then
            timeScarePeds = 200
            scarePedPos = Player.Character.Position
        End If
    End Sub

    ''' <summary>
    ''' Scare peds nearby existing and wanted level, as well as, create wanted
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub scarePedsTick()
        If timeScarePeds > 0 Then
            timeScarePeds -= Interval
            If timeScarePeds <= 0 Then  ''Timer over, start investigation
                Dim playerWL As Short = myNative.getWantedLevel
                Dim setPolice As Boolean = True
                For Each p As Ped In World.GetPeds(scarePedPos, 50)
                    If Me.Exists(p) AndAlso p.Health > 0 AndAlso p <> Player.Character Then
                        ' A ped that throws is skipped by the empty Catch.
                        Try
                            ' Only the first living cop found within 50 units raises the wanted
                            ' level, and only below level 3. From 0 it jumps to 2; otherwise it
                            ' goes up by one.
                            If playerWL < 3 AndAlso setPolice AndAlso p.PedType = PedType.Cop Then ''One police have seen you and increase the WL level
                                setPolice = False
                                If playerWL < 1 Then
                                    Native.Function.Call("ALTER_WANTED_LEVEL_NO_DROP", Player, 2)
                                    Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Player)
                                Else
                                    Native.Function.Call("ALTER_WANTED_LEVEL_NO_DROP", Player, playerWL + 1)
                                    Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Player)
                                End If
                            Else
                                ' Other cops are left alone. Civilians react unless
                                ' ARE_ENEMY_PEDS_IN_AREA is true within 2 units: drivers cruise
                                ' off at speed 80, and peds on foot flee from the player for
                                ' 10000.
                                If p.PedType <> GTA.PedType.Cop Then  ''Check if is not a police
                                    If Native.Function.Call(Of Boolean)("ARE_ENEMY_PEDS_IN_AREA", Player.Character, p.Position.X, p.Position.Y, p.Position.Z, 2) = False Then  ''If is not a hunt, start fleeing
                                        p.Task.ClearAll()
                                        If Exists(p.CurrentVehicle) Then
                                            p.Task.CruiseWithVehicle(p.CurrentVehicle, 80, False)
                                        Else
                                            p.Task.FleeFromChar(Player.Character, False, 10000)
                                        End If
                                    End If
                                End If
                            End If
                        Catch
                        End Try
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub engineFX()
        If Game.isGameKeyPressed(GameKey.MoveForward) Then  ''The X Button or "A" to accelerate
            ' propelerFXSize moves by 0.1 per call towards 1, or towards 1.5 while sprint is held.
            ' It only passes 1 with sprint, and above 1 the boost force and jet sounds run. Going
            ' from 1 to 1.5 takes 5 calls.
            Dim maxSpeedPropeler As Double = 1
            If Game.isGameKeyPressed(GameKey.Sprint) Then ''Effectively triangle
                maxSpeedPropeler = 1.5
            End If

            If Me.propelerFXSize < maxSpeedPropeler Then  ''Propeler size will increase
                Me.propelerFXSize += 0.1
                If Me.propelerFXSize > maxSpeedPropeler Then
                    Me.propelerFXSize = maxSpeedPropeler
                End If
            ElseIf Me.propelerFXSize > maxSpeedPropeler Then
                Me.propelerFXSize -= 0.1
            End If

            If Me.propelerFXSize > 1 Then
                If Player.Character.CurrentVehicle.isOnAllWheels Then   ''Apply power for "boost"
                    Player.Character.CurrentVehicle.ApplyForce(Player.Character.CurrentVehicle.Direction * 0.5F)
                End If
                ''Play light jet sound
                If Me.engineJetSoundID <= 0 Then
                    Me.engineJetSoundID = myNative.getSoundID
                    If Me.engineJetSoundID > 0 Then
                        myNative.playSoundFromObject("JETS_AMBIENT_IDLES_LIGHT_JET", Me.engineJetSoundObject, Me.engineJetSoundID)
                    End If
                End If

                ''Play jet sound
                If Me.engineJetAuxSoundID <= 0 Then
                    Me.engineJetAuxSoundID = myNative.getSoundID
                    If Me.engineJetAuxSoundID > 0 Then
                        myNative.playSoundFromVehicle("VEHICLES_AMBIENT_JETS_MIDRANGE_PHASE_JET_1", Player.Character.CurrentVehicle, Me.engineJetAuxSoundID)
                        Me.bPlayEngineSoundAux = False
                    End If
                ElseIf Me.bPlayEngineSoundAux Then
                    myNative.playSoundFromVehicle("VEHICLES_AMBIENT_JETS_MIDRANGE_PHASE_JET_1", Player.Character.CurrentVehicle, Me.engineJetAuxSoundID)
                    Me.bPlayEngineSoundAux = False
                End If

                If Me.engineJetSoundID > 0 Then  ''Engine sound is really beeing playing - Jet object
                    ' The jet sound object moves in by 0.2 per call but is clamped at 9. While
                    ' boosting it is therefore reattached at 9 units along the car's Y axis on
                    ' every call.
                    If Me.engineJetSoundDist > 5 Then
                        Me.engineJetSoundDist -= 0.2
                        If Me.engineJetSoundDist < 9 Then
                            Me.engineJetSoundDist = 9
                        End If
                        Me.engineJetSoundObject.AttachToVehicle(Player.Character.CurrentVehicle, New Vector3(0, Me.engineJetSoundDist, 0), Vector3.Zero)
                    End If
                End If
            ElseIf Me.engineJetSoundDist < 20 Then
                Me.engineJetSoundDist += 1
                Me.engineJetSoundObject.AttachToVehicle(Player.Character.CurrentVehicle, New Vector3(0, Me.engineJetSoundDist, 0), Vector3.Zero)
                If Me.engineJetSoundDist >= 20 Then
                    Me.engineJetSoundObject.Collision = False
                    Me.engineJetSoundObject.Detach()
                    Me.engineJetSoundObject.FreezePosition = True
                    Me.engineJetSoundObject.Position = Vector3.Zero.Around(300) + Vector3.WorldDown * 100
                    Me.engineJetSoundObject.Visible = False

                    myNative.stopSound(Me.engineJetAuxSoundID)
                    Me.bPlayEngineSoundAux = True
                End If
            End If

            ''Engine Sound - the aux one
            If Me.engineSoundID <= 0 Then
                Me.engineSoundID = myNative.getSoundID
                If Me.engineSoundID <> 0 Then
                    myNative.playSoundFromObject("heli_exhaust", Me.engineSoundObject, Me.engineSoundID)
                End If
            Else
                ' While accelerating, the exhaust sound object closes from 50 to 3 in steps of 2,
                ' about 24 calls. When released it moves back out by 3 per call, about 16 calls,
                ' and is then parked.
                If Me.engineSoundDist > 3 Then
                    Me.engineSoundDist -= 2
                    If Me.engineSoundDist < 3 Then
                        Me.engineSoundDist = 3
                    End If
                    Me.engineSoundObject.AttachToVehicle(Player.Character.CurrentVehicle, New Vector3(0, Me.engineSoundDist, 0), Vector3.Zero)
                End If
            End If
        Else
            If Me.propelerFXSize > 0 Then
                ' Off the throttle the glow drops by 1 per call, so even 1.5 is gone after 2
                ' calls. The aux jet sound stops when the size reaches 0.
                Me.propelerFXSize -= 1
                If Me.propelerFXSize <= 0 Then
                    myNative.stopSound(Me.engineJetAuxSoundID)
                    Me.bPlayEngineSoundAux = True
                End If
            End If

            If Me.engineSoundDist < 50 Then
                Me.engineSoundDist += 3
                Me.engineSoundObject.AttachToVehicle(Player.Character.CurrentVehicle, New Vector3(0, Me.engineSoundDist, 0), Vector3.Zero)
                If Me.engineSoundDist >= 50 Then
                    Me.engineSoundObject.Collision = False
                    Me.engineSoundObject.Detach()
                    Me.engineSoundObject.FreezePosition = True
                    Me.engineSoundObject.Position = Vector3.Zero.Around(300) + Vector3.WorldDown * 100
                    Me.engineSoundObject.Visible = False
                End If
            End If

            If Me.engineJetSoundDist < 20 Then
                Me.engineJetSoundDist += 1
                Me.engineJetSoundObject.AttachToVehicle(Player.Character.CurrentVehicle, New Vector3(0, Me.engineJetSoundDist, 0), Vector3.Zero)
                If Me.engineJetSoundDist >= 20 Then
                    Me.engineJetSoundObject.Collision = False
                    Me.engineJetSoundObject.Detach()
                    Me.engineJetSoundObject.FreezePosition = True
                    Me.engineJetSoundObject.Position = Vector3.Zero.Around(300) + Vector3.WorldDown * 100
                    Me.engineJetSoundObject.Visible = False
                End If
            End If

            ' Reversing above speed 10 on all wheels adds a backward push.
            If Game.isGameKeyPressed(GameKey.MoveBackward) AndAlso Player.Character.CurrentVehicle.Speed > 10 AndAlso Player.Character.CurrentVehicle.isOnAllWheels Then ''Effectively square
                Player.Character.CurrentVehicle.ApplyForce(Player.Character.CurrentVehicle.Direction * -0.5F)
            End If
        End If

        ''Elevate
        If Player.Character.CurrentVehicle.isOnAllWheels AndAlso Player.Character.CurrentVehicle.Speed > 40 Then
            If Game.isGameKeyPressed(GameKey.MoveLeft) OrElse Game.isGameKeyPressed(GameKey.MoveRight) Then
                Player.Character.CurrentVehicle.ApplyForce(Vector3.WorldDown * 0.2F)
            End If
        End If

        If Me.propelerFXSize > 0 Then
            ' Both directions are unit vectors, so the length of their difference is 0 when the
            ' camera looks along the car and about 1.41 at 90 degrees. The corona is drawn only
            ' while that length is below 0.7, which is about 41 degrees off the car's heading. For
            ' example, looking straight ahead at size 1.5 gives 100 * 0.7 * 1.5 = 105.
            Dim angleCam As Vector3 = Game.CurrentCamera.Direction - Player.Character.CurrentVehicle.Direction
            Dim propIntensity As Double = 0.7 - angleCam.Length
            If propIntensity > 0 Then
                myNative.drawCorona(Player.Character.CurrentVehicle.GetOffsetPosition(Vector3.RelativeBack * 2.35F + Vector3.RelativeBottom * 0.15F), 100 * propIntensity * Me.propelerFXSize, 200, 200, 100)
            End If
            myNative.triggerPTFXOnVehicle("muz_minigun", Player.Character.CurrentVehicle, Vector3.RelativeBack * 2.2F + Vector3.RelativeBottom * 0.15F, New GTA.Vector3(0, 0, 180), 0.2 * Me.propelerFXSize)
        End If
    End Sub
#End Region

#Region "Grenades tick"
    Private attackButtonWasDown As Boolean  ''If attack button was down before (to control grenades melee)
    Private Sub grenadesTick()
        ' After a press has acted, nothing runs until the attack key is let go, so one press does
        ' one release or one detonation.
        If Me.attackButtonWasDown AndAlso Game.isGameKeyPressed(GameKey.Attack) Then Exit Sub
        Me.attackButtonWasDown = False

        If gunMode = 2 AndAlso Game.isGameKeyPressed(GameKey.Attack) Then  ''Bombs start only if all grenades were released (and all were replaced first)
            Me.attackButtonWasDown = True
            myNative.playSound("anim_taxi_driver_push_button_b", -1)

            ' bNoOneReleased is true when at least one grenade is ready and not yet released. In
            ' that case all grenades are released; otherwise all are blown up and reattached.
            Dim bNoOneReleased As Boolean = False
            For Each g As TGrenade In Me.Grenades
                If g.released = False And g.ready Then
                    bNoOneReleased = True
                    Exit For
                End If
            Next

            If bNoOneReleased Then
                Me.msg("Releasing grenades, press again to detonate!", 1000)
                For Each g As TGrenade In Me.Grenades
                    Try
                        g.release(Player.Character.CurrentVehicle, True)
                    Catch
                        ' A grenade whose object failed is deleted and recreated. It stays
                        ' unattached until the next attach call.
                        Try
                            g.g.Delete()
                        Catch
                        End Try
                        g.g = Nothing
                        g.createObjects()
                    End Try
                Next


                scarePeds()
            Else
                Dim tmpStep As Short = 1
                For Each g As TGrenade In Me.Grenades
                    Try
                        g.blowUp()
                        If Me.Exists(Me.lastCar) Then
                            g.attach(tmpStep, Me.lastCar)
                        End If
                    Catch
                        Try
                            g.g.Delete()
                        Catch
                        End Try
                        g.g = Nothing
                        g.createObjects()
                    End Try
                Next
            End If
        End If
    End Sub
#End Region

#Region "Batman Aux Functions"
    ''' <summary>
    ''' Checks if the player is inside the batmobile, if the player has no vehicle or any other vehicle or if his health is less than 0
    ''' </summary>
    ''' <returns>True if is in the batmobile, false otherwise</returns>
    ''' <remarks>This aux function has to be called on tick when using because is not an event (uses tick, not keydown)</remarks>
    Private Function playerInBatmobile() As Boolean
        ' Any vehicle of the Batmobile model counts, not only theBatmobile. Returns false when the
        ' player is dead or on foot.
        Return Not (Player.Character.Health <= 0 OrElse Me.Exists(Player.Character.CurrentVehicle) = False OrElse Me.Exists(mCarModel) = False OrElse Player.Character.CurrentVehicle.Model.Hash <> Me.mCarModel.Hash)
    End Function

    ''Moving and creating grenades inside the list
    Private Sub checkItensToCreate()  ''Check if is last car setup - the same is update the car proofs
        If bUpdateCarProofs Then  ''If car proofs need to be updated
            bUpdateCarProofs = False
            If bBatmobileIndestructible Then
                Player.Character.CurrentVehicle.MakeProofTo(True, True, True, True, True)
                Player.Character.CurrentVehicle.CanBeDamaged = False
                Player.Character.CurrentVehicle.CanBeVisiblyDamaged = False
            Else
                Player.Character.CurrentVehicle.MakeProofTo(True, True, False, False, False)
                Player.Character.CurrentVehicle.CanBeDamaged = True
                Player.Character.CurrentVehicle.CanBeVisiblyDamaged = True
            End If
        End If

        ' An empty grenade list marks the first setup in a Batmobile. Proofs are applied, four
        ' grenades are placed at X plus or minus 1.4, Y 2.6 at the front and -1.4 at the rear, Z
        ' -0.25, and both miniguns are built.
        If Me.Grenades.Count = 0 Then
            lastCar = Player.Character.CurrentVehicle
            If bBatmobileIndestructible Then
                Player.Character.CurrentVehicle.MakeProofTo(True, True, True, True, True)
                Player.Character.CurrentVehicle.CanBeDamaged = False
                Player.Character.CurrentVehicle.CanBeVisiblyDamaged = False
            Else
                Player.Character.CurrentVehicle.MakeProofTo(True, True, False, False, False)
                Player.Character.CurrentVehicle.CanBeDamaged = True
                Player.Character.CurrentVehicle.CanBeVisiblyDamaged = True
            End If

            Dim tmpStep As Short = 1
            For j As Short = 1 To 4
                Me.tmpGrenade = New TGrenade
                ' This loop waits in 100 ms steps until object creation succeeds, with no limit.
                While Me.tmpGrenade.createObjects = False
                    Me.msg("Setting up the car...", 200)
                    Me.Wait(100)
                End While

                If j = 1 Then
                    tmpGrenade.attachOffset.X = 1.4
                    tmpGrenade.attachOffset.Y = 2.6
                    tmpGrenade.leftOne = False
                ElseIf j = 2 Then
                    ' Negative X grenades are the leftOne ones, which release pushes to the car's
                    ' left.
                    tmpGrenade.attachOffset.X = -1.4
                    tmpGrenade.attachOffset.Y = 2.6
                    tmpGrenade.leftOne = True
                ElseIf j = 3 Then
                    tmpGrenade.attachOffset.X = 1.4
                    tmpGrenade.attachOffset.Y = -1.4
                    tmpGrenade.leftOne = False
                Else
                    tmpGrenade.attachOffset.X = -1.4
                    tmpGrenade.attachOffset.Y = -1.4
                    tmpGrenade.leftOne = True
                End If
                tmpGrenade.attachOffset.Z = -0.25
                tmpGrenade.attach(tmpStep, lastCar)
                Me.Grenades.Add(Me.tmpGrenade)
            Next

            Me.miniGun_left = New TMinigun
            Me.miniGun_left.pitchFix = 0.1
            Me.miniGun_left.attachOffset.X = 0.87
            Me.miniGun_left.attachOffset.Z = -0.15
            Me.miniGun_left.attachOffset.Y = 1.5
            While (Not Me.miniGun_left.createObjects)
                Me.Wait(10)
            End While
            Me.miniGun_left.car = lastCar
            Me.miniGun_left.idle()
            Me.miniGun_left.aimAt(lastCar.Direction)
            Me.miniGun_left.MGRot.X = Helper.DegreeToRadian(90)  ''The minigun analysed has to be facinf backward

            Me.miniGun_right = New TMinigun
            Me.miniGun_right.pitchFix = 0.1
            Me.miniGun_right.attachOffset.X = -0.8
            Me.miniGun_right.attachOffset.Z = -0.15
            Me.miniGun_right.attachOffset.Y = 1.5
            While (Not Me.miniGun_right.createObjects)
                Me.Wait(10)
            End While
            Me.miniGun_right.car = lastCar
            Me.miniGun_right.idle()
            Me.miniGun_right.aimAt(lastCar.Direction)
            Me.miniGun_right.MGRot.Z = Helper.DegreeToRadian(90)
        Else
            ' On entering a different car of the Batmobile model, lastCar is updated and every
            ' grenade and minigun is reattached to it.
            If lastCar <> Player.Character.CurrentVehicle Then
                lastCar = Player.Character.CurrentVehicle
                If bBatmobileIndestructible Then
                    Player.Character.CurrentVehicle.MakeProofTo(True, True, True, True, True)
                    Player.Character.CurrentVehicle.CanBeDamaged = False
                    Player.Character.CurrentVehicle.CanBeVisiblyDamaged = False
                Else
                    Player.Character.CurrentVehicle.MakeProofTo(True, True, False, False, False)
                    Player.Character.CurrentVehicle.CanBeDamaged = True
                    Player.Character.CurrentVehicle.CanBeVisiblyDamaged = True
                End If

                Dim tmpStep As Short = 1
                For Each g As TGrenade In Me.Grenades
                    g.attach(tmpStep, lastCar)
                Next

                miniGun_left.car = lastCar
                miniGun_left.idle()
                miniGun_right.car = lastCar
                miniGun_right.idle()
            End If
        End If
    End Sub

#Region "Debug commands"
    Private Sub console_CMD(sender As Object, e As GTA.ConsoleEventArgs)
        If Me.bModOK = False Then
            Exit Sub
        End If

        ' The command is matched case-insensitively.
        If e.Command.ToLower = "batmobile" Then
            mMenu.Show()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Waits the given time, in steps of 10 milliseconds
    ''' </summary>
    ''' <param name="time">Time to wait, in milliseconds</param>
    ''' <remarks></remarks>
    Private Sub waitEx(time As Short)
        ' Counts wall-clock time in 10 ms waits. time is a Short, so the longest wait is 32767 ms.
        Dim t0 As DateTime = Now
        Dim t1 As TimeSpan = Now.Subtract(t0)
        While t1.TotalMilliseconds < time
            Me.Wait(10)
            t1 = Now.Subtract(t0)
        End While
    End Sub

    Private Function securePlayAnim(p As Ped, animset As AnimationSet, animName As String, speed As Double, Optional animFlag As AnimationFlags = 0) As Boolean
        ''I will wait for animation be playing and then return
        p.Animation.Play(animset, animName, speed, animFlag)
        ' Polls up to 10 times, 10 ms apart. Returns false if the animation hasn't started within
        ' 100 ms.
        Dim tout As Double = 100
        Dim twait As Double = 10
        While tout > 0 AndAlso p.Animation.isPlaying(animset, animName) = False
            tout -= twait
            Me.Wait(twait)
        End While
        Return (tout > 0)
    End Function

    ''_____----------_____----------
    ''Texts
    ''_____----------_____----------
    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GTA.GraphicsEventArgs)
        DisplayMessage.Tick(e)
        mMenu.Tick(e.Graphics)
    End Sub

    Public Shared Sub drawTextWithEffect(e As GTA.GraphicsEventArgs, text As String, x As Double, y As Double)
        ' The backdrop bar is 29 high and starts 11 below y. The text is drawn twice: black offset
        ' by 2 as a shadow, then light grey on top.
        e.Graphics.DrawRectangle(840 * Batmobile.width_Coef, (y + 11) * Batmobile.height_Coef, 1680 * Batmobile.width_Coef, 29 * Batmobile.height_Coef, Color.FromArgb(100, 0, 0, 0))
        e.Graphics.DrawText(text, (x + 2) * Batmobile.width_Coef, (y + 2) * Batmobile.height_Coef, Color.Black)
        e.Graphics.DrawText(text, x * Batmobile.width_Coef, y * Batmobile.height_Coef, Color.FromArgb(255, 200, 200, 200))
    End Sub

#End Region

#End Region

End Class
