' Wraps game native calls behind plain methods: a wanted-level query, corona and checkpoint
' drawing, collision toggles, a spinning target marker, sound playback, particle effects,
' animation control and helper object creation. The only shared state is the helper object
' targetObjectAux and the spin angle targetHUDRotation, both used by drawTargetHUD. The first
' drawTargetHUD call only creates the helper through createObjects and draws nothing, so markers
' appear from the second call on. securePlayAnim and loadAnimSet block the current script in 10 ms
' waits while they poll for a result.
Imports GTA

Public Class SomeNativeCalls
#Region "sphere Object"
    ''' <summary>
    ''' Helper object created once by createObjects, then frozen, hidden and without collision;
    ''' drawTargetHUD copies the camera rotation onto it and uses its offsets as a reference frame
    ''' for placing markers.
    ''' </summary>
    Dim targetObjectAux As GTA.Object = Nothing
#End Region
    'Returns max wanted Level
    Public Function getWantedLevel() As Integer
        ' Thresholds are tested from highest to lowest and the first true answer returns threshold
        ' plus one; a wanted level of 3 fails the 5, 4 and 3 tests, passes the 2 test and returns
        ' 3, while any level above 5 returns 6.
        If GTA.Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 5) Then
            Return 6
        End If
        If GTA.Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 4) Then
            Return 5
        End If
        If GTA.Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 3) Then
            Return 4
        End If
        If GTA.Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 2) Then
            Return 3
        End If
        If GTA.Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 1) Then
            Return 2
        End If
        If GTA.Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Game.LocalPlayer, 0) Then
            Return 1
        End If
        Return 0
    End Function


    Public Sub drawCorona(ByVal pos As Vector3, ByVal diameter As Double, ByVal red As Short, ByVal green As Short, ByVal blue As Short)
        ' The diameter and colour values go to the native unchanged, in the order position,
        ' diameter, two zero arguments, then red, green, blue.
        GTA.Native.Function.Call("draw_corona", pos.X, pos.Y, pos.Z, diameter, 0, 0, red, green, blue)
    End Sub

    Public Sub setCarCollision(ByVal car As GTA.Vehicle, ByVal bCollision As Boolean)
        GTA.Native.Function.Call("set_car_collision", car, bCollision)
    End Sub

    Public Sub setPedCollision(ByVal ped As GTA.Ped, ByVal bCollision As Boolean)
        GTA.Native.Function.Call("SET_CHAR_COLLISION", ped, bCollision)
    End Sub

#Region "Fancy HUD"

    ''' <summary>
    ''' Spin angle in degrees for the helper's Y rotation, advanced by 10 on every drawTargetHUD
    ''' call that has a helper object.
    ''' </summary>
    Dim targetHUDRotation As Double = 0

    ''' <summary>
    ''' A ped target takes priority when both are given; with neither, the helper is still rotated
    ''' but nothing is drawn. Any exception thrown while drawing is caught and ignored, so a failed
    ''' frame is silently skipped.
    ''' </summary>
    Public Sub drawTargetHUD(ByVal pTarget As GTA.Ped, ByVal vTarget As GTA.Vehicle, ByVal red As Short, ByVal green As Short, ByVal blue As Short)
        Try
            If Not targetObjectAux Is Nothing Then
                'HUD try

                Dim multiplierScale As Double = 1
                Dim multiplierWidth As Double
                Dim extraHealthLen As Double

                Dim newSpot As Vector3
                Dim targetBone As Vector3

                ' The helper takes the camera rotation with Y replaced by the spin angle, so the
                ' offsets used below turn with the camera and spin around the view axis.
                Dim vHUD As Vector3 = Game.CurrentCamera.Rotation
                vHUD.Y = targetHUDRotation
                targetObjectAux.Rotation = vHUD

                targetHUDRotation += 10
                ' The angle is applied before it is incremented, so 360 is still used once, the
                ' next increment gives 370, and only then does it reset to 0.
                If targetHUDRotation > 360 Then
                    targetHUDRotation = 0
                End If

                If Not pTarget Is Nothing Then
                    ' Marker size grows with distance from the player, at 1% of the distance; a
                    ' ped 50 units away gives 0.5 for the checkpoints and 50 for the corona
                    ' diameters below.
                    multiplierWidth = pTarget.Position.DistanceTo(GTA.Game.LocalPlayer.Character.Position) * 0.01
                    targetBone = pTarget.GetBonePosition(GTA.Bone.Head)
                    extraHealthLen = 0.25
                    ' Position minus GetOffsetPosition(v) is the negated world-space offset, so a
                    ' RelativeRight offset places the point 0.25 units to the helper frame's left
                    ' of the head bone.
                    newSpot = targetBone + targetObjectAux.Position - targetObjectAux.GetOffsetPosition(Vector3.RelativeRight * extraHealthLen)

                ElseIf Not vTarget Is Nothing Then
                    ' Vehicles use a scale of 2 and a length of 1, putting the four markers 2
                    ' units from the vehicle's centre instead of 0.25 units from a ped's head.
                    multiplierScale = 2
                    multiplierWidth = vTarget.Position.DistanceTo(GTA.Game.LocalPlayer.Character.Position) * 0.01
                    targetBone = vTarget.Position
                    extraHealthLen = 1
                    newSpot = targetBone + targetObjectAux.Position - targetObjectAux.GetOffsetPosition(Vector3.RelativeRight * extraHealthLen * multiplierScale)

                    'TOP LINES
                    GTA.Native.Function.Call("draw_corona", targetBone.X, targetBone.Y, targetBone.Z, multiplierWidth * 100 * 0.8, 0, 0, red, green, blue)
                    ' Only vehicles get this centre marker, drawn at 80% of the width used for the
                    ' four surrounding markers.
                    GTA.Native.Function.Call("DRAW_CHECKPOINT", targetBone.X, targetBone.Y, targetBone.Z, multiplierWidth * 0.8, red, green, blue)

                Else
                    ' With no target, nothing is drawn this call.
                    Return
                End If

                'BOTTOM LINES
                'FIRST
                GTA.Native.Function.Call("draw_corona", newSpot.X, newSpot.Y, newSpot.Z, multiplierWidth * 100, 0, 0, red, green, blue)
                ' Each of the four surrounding points gets a corona at 100 times the width plus a
                ' checkpoint at the width itself, in this order: left, right, top, bottom,
                ' following the same negated-offset rule.
                GTA.Native.Function.Call("DRAW_CHECKPOINT", newSpot.X, newSpot.Y, newSpot.Z, multiplierWidth, red, green, blue)

                'Right
                newSpot = targetBone + targetObjectAux.Position - targetObjectAux.GetOffsetPosition(Vector3.RelativeLeft * extraHealthLen * multiplierScale)

                GTA.Native.Function.Call("draw_corona", newSpot.X, newSpot.Y, newSpot.Z, multiplierWidth * 100, 0, 0, red, green, blue)
                GTA.Native.Function.Call("DRAW_CHECKPOINT", newSpot.X, newSpot.Y, newSpot.Z, multiplierWidth, red, green, blue)

                'SECOND
                'Top
                newSpot = targetBone + targetObjectAux.Position - targetObjectAux.GetOffsetPosition(Vector3.RelativeBottom * extraHealthLen * multiplierScale)

                GTA.Native.Function.Call("draw_corona", newSpot.X, newSpot.Y, newSpot.Z, multiplierWidth * 100, 0, 0, red, green, blue)
                GTA.Native.Function.Call("DRAW_CHECKPOINT", newSpot.X, newSpot.Y, newSpot.Z, multiplierWidth, red, green, blue)

                'Bottom
                newSpot = targetBone + targetObjectAux.Position - targetObjectAux.GetOffsetPosition(Vector3.RelativeTop * extraHealthLen * multiplierScale)

                GTA.Native.Function.Call("draw_corona", newSpot.X, newSpot.Y, newSpot.Z, multiplierWidth * 100, 0, 0, red, green, blue)
                GTA.Native.Function.Call("DRAW_CHECKPOINT", newSpot.X, newSpot.Y, newSpot.Z, multiplierWidth, red, green, blue)
                '/HUD try
            Else
                ' Runs only while no helper exists; if creation fails, the next call tries again.
                createObjects()
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Sounds"

    ''' <summary>
    ''' The default ID of -1 is passed to the native unchanged; pass an ID from getSoundID to be
    ''' able to stop the sound later with stopSound.
    ''' </summary>
    Public Sub playSound(ByVal SoundName As String, Optional ByVal ID As Integer = -1)
        'Play sound from Frontend
        GTA.Native.Function.Call("PLAY_SOUND", ID, SoundName)
    End Sub

    Public Sub playSoundFromPos(ByVal SoundName As String, ByVal pos As Vector3, Optional ByVal ID As Integer = -1)
        'Play sound from position
        GTA.Native.Function.Call("PLAY_SOUND_FROM_POSITION", ID, SoundName, pos.X, pos.Y, pos.Z)
    End Sub

    Public Sub playSoundFromObject(ByVal SoundName As String, ByVal obj As GTA.Object, Optional ByVal ID As Integer = -1)
        'Play sound from object
        GTA.Native.Function.Call("PLAY_SOUND_FROM_OBJECT", ID, SoundName, obj)
    End Sub

    Public Sub playSoundFromPed(ByVal SoundName As String, ByVal ped As GTA.Ped, Optional ByVal ID As Integer = -1)
        'Play sound from ped
        GTA.Native.Function.Call("PLAY_SOUND_FROM_PED", ID, SoundName, ped)
    End Sub

    Public Sub playSoundFromVehicle(ByVal SoundName As String, ByVal veh As GTA.Vehicle, Optional ByVal ID As Integer = -1)
        'Play sound from vehicle
        GTA.Native.Function.Call("PLAY_SOUND_FROM_VEHICLE", ID, SoundName, veh)
    End Sub

    Public Sub stopSound(ByVal ID As Integer)
        'Stop sound
        GTA.Native.Function.Call("STOP_SOUND", ID)
    End Sub

    'Get free sound ID
    Public Function getSoundID()
        ' Gives an ID that can be passed to the play methods and to stopSound.
        Return GTA.Native.Function.Call(Of Integer)("get_sound_id")
    End Function

    'Sound End
#End Region

#Region "Particles"
    ''' <summary>
    ''' Takes an ID returned by one of the startPTFX methods.
    ''' </summary>
    Public Sub stopPTFX(ByVal ID As Integer)
        GTA.Native.Function.Call("stop_ptfx", ID)
    End Sub

    Public Function startPTFX(ByVal ptfx As String, ByVal pos As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        ' The start variants return the native's integer result, which is the ID used by stopPTFX
        ' and updatePTFX.
        Return GTA.Native.Function.Call(Of Integer)("START_PTFX", ptfx, pos.X, pos.Y, pos.Z, rot.X, rot.Y, rot.Z, size)
    End Function

    Public Function startPTFXOnPed(ByVal ptfx As String, ByVal ped As GTA.Ped, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        Return GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_PED", ptfx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Function

    Public Function startPTFXOnPedBone(ByVal ptfx As String, ByVal ped As GTA.Ped, ByVal bone As GTA.Bone, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        ' The bone goes in as its integer enum value, after the rotation and before the size.
        Return GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_PED_BONE", ptfx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, CInt(bone), size)
    End Function

    Public Function startPTFXOnObject(ByVal ptfx As String, ByVal obj As GTA.Object, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        Return GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", ptfx, obj, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Function

    Public Function startPTFXOnVehicle(ByVal ptfx As String, ByVal veh As GTA.Vehicle, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        Return GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", ptfx, veh, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Function

    ''' <summary>
    ''' The trigger variants return nothing, so their effects cannot be stopped or moved through
    ''' this class.
    ''' </summary>
    Public Sub triggerPTFX(ByVal ptfx As String, ByVal pos As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        GTA.Native.Function.Call("TRIGGER_PTFX", ptfx, pos.X, pos.Y, pos.Z, rot.X, rot.Y, rot.Z, size)
    End Sub

    Public Sub triggerPTFXOnPed(ByVal ptfx As String, ByVal ped As GTA.Ped, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        GTA.Native.Function.Call("TRIGGER_PTFX_ON_PED", ptfx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Sub

    Public Sub triggerPTFXOnPedBone(ByVal ptfx As String, ByVal ped As GTA.Ped, ByVal bone As GTA.Bone, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        GTA.Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", ptfx, ped, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, CInt(bone), size)
    End Sub

    Public Sub triggerPTFXOnObject(ByVal ptfx As String, ByVal obj As GTA.Object, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        GTA.Native.Function.Call("TRIGGER_PTFX_ON_OBJ", ptfx, obj, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Sub

    Public Sub triggerPTFXOnVehicle(ByVal ptfx As String, ByVal veh As GTA.Vehicle, ByVal offset As Vector3, ByVal rot As Vector3, Optional ByVal size As Double = 1)
        GTA.Native.Function.Call("TRIGGER_PTFX_ON_VEH", ptfx, veh, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, size)
    End Sub

    Public Sub updatePTFX(ByVal ID As Integer, ByVal newPos As Vector3, ByVal newRot As Vector3)
        ' Moves an effect that was started earlier, identified by its ID, to new offsets and
        ' rotation.
        GTA.Native.Function.Call("UPDATE_PTFX_OFFSETS", ID, newPos.X, newPos.Y, newPos.Z, newRot.X, newRot.Y, newRot.Z)
    End Sub
#End Region

#Region "Animations"
    'SET ANIM PERCENT
    'If you use this method, it will set the animation to a specific time
    Public Sub setAnimPercent(ByVal p As GTA.Ped, ByVal animSetName As String, ByVal animName As String, ByVal percent As Double) 'Percent => 0,0 to 1,0f
        ' The percent goes to the native unchanged; the trailing note gives its range as 0.0 to
        ' 1.0.
        GTA.Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", p, animSetName, animName, percent)
    End Sub

    'SET ANIM SPEED
    'This method will set the animation speed for a specific animation
    Public Sub setAnimSpeed(ByVal p As GTA.Ped, ByVal animSetName As String, ByVal animName As String, ByVal speed As Double)
        GTA.Native.Function.Call("SET_CHAR_ANIM_SPEED", p, animSetName, animName, speed)
    End Sub

    'SET ALL ANIMS SPEED
    Public Sub setAllAnimsSpeed(ByVal p As GTA.Ped, ByVal speed As Double)
        GTA.Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", p, speed)
    End Sub

    'SECURE PLAY ANIM METHOD
    'Sometimes when you set a task to play a special animation, sometimes the task don't start inmediatelly.
    'So I made this method that wait for some secods to be sure that the task has started so you can affect that animation with native calls.
    Public Function securePlayAnim(ByVal p As GTA.Ped, ByVal animset As GTA.AnimationSet, ByVal animName As String, ByVal speed As Double, Optional ByVal animFlag As GTA.AnimationFlags = GTA.AnimationFlags.None) As Boolean
        ' Starts the animation, then polls every 10 ms for at most 100 ms in total until isPlaying
        ' reports it.
        p.Animation.Play(animset, animName, speed, animFlag)
        Dim timeoutMS As Double = 10 * 10 'Todo el tiempo en milisegundos que espera a que se empiece a reproducir la animacion
        Dim lapseMS As Double = 10
        ' If the animation is playing at the first check, the method returns True without waiting;
        ' each failed check takes 10 off the budget, so after ten failed checks timeoutMS reaches
        ' 0, the loop ends and the method returns False.
        Do While timeoutMS > 0 AndAlso Not p.Animation.isPlaying(animset, animName)
            timeoutMS -= lapseMS
            GTA.Game.WaitInCurrentScript(lapseMS)
        Loop
        Return (timeoutMS > 0)
    End Function

    'LOAD ANIM SET
    'Use this method to be sure of what is requesting a animset and wait untill is loaded.
    Public Function loadAnimSet(ByVal sAnimSet As String, Optional ByVal iTimeout As Short = 1000) As Boolean
        ' Counts milliseconds waited in steps of 10; the default timeout of 1000 allows up to 100
        ' waits.
        Dim iTime As Short = 0
        ' Requests the set first, then polls HAVE_ANIMS_LOADED until it reports the set as loaded
        ' or the timeout is reached.
        GTA.Native.Function.Call("request_anims", sAnimSet)
        Do While iTime < iTimeout AndAlso Not GTA.Native.Function.Call(Of Boolean)("HAVE_ANIMS_LOADED", sAnimSet)
            iTime += 10
            GTA.Game.WaitInCurrentScript(10)
        Loop
        ' True only when the set was found loaded before the counter reached iTimeout.
        Return iTime < iTimeout
    End Function

#End Region

#Region "Objects"

    Public Function createObjects() As Boolean
        ' Creates the helper only once; later calls reuse the existing instance and just reapply
        ' its settings.
        If targetObjectAux Is Nothing Then
            ' The helper is placed at a position given by Around(25) relative to the world origin.
            targetObjectAux = World.CreateObject("cj_dart_1", Vector3.Zero.Around(25))
        End If
        If Not targetObjectAux Is Nothing Then
            ' Freezing it, hiding it and turning off its collision leaves the helper as an
            ' invisible reference frame that does not interact with the world.
            targetObjectAux.FreezePosition = True
            targetObjectAux.Visible = False
            targetObjectAux.Collision = False

        End If
        ' False when the game returned no object, which makes drawTargetHUD call this method again
        ' on its next call.
        Return Not targetObjectAux Is Nothing
    End Function

#End Region

End Class
