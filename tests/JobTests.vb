Imports System.IO

'' One test a job of ../shared/JOBS.md, through Batmobile as the host creates and drives it,
'' then the rules that the jobs rest on.
Public Class JobTests
    ''' <summary>
    ''' Each "key Down" moves the highlight one row.
    ''' </summary>
    Private Shared Function Rows(ByVal n As Integer) As String()
        Return Enumerable.Repeat("key Down", n).ToArray
    End Function

    ''' <summary>
    ''' Opens the menu, moves down n rows from the first, presses Enter and draws the frame, so a
    ''' row's result text can be checked: row 1 switches the gun, 4 fixes tires, 5 swaps the player
    ''' model and 6 toggles indestructible.
    ''' </summary>
    Private Shared Function ChooseRow(ByVal n As Integer) As String()
        Return {"console batmobile"}.Concat(Rows(n)).Concat({"key Enter", "draw"}).ToArray
    End Function

    <Fact>
    Public Sub Job01_StartWritesMissingOptionsAndDrawsNothing()
        ' Only sCarModel is given; starting must write every other option with its default and
        ' keep ADMIRAL. Two rocket objects exist at once, nothing is drawn before the menu opens,
        ' and B then one tick creates exactly one car of the configured model.
        Start("[general]" & vbLf & "sCarModel=ADMIRAL" & vbLf)
        Dim ini As String = File.ReadAllText(IniPath)
        For Each optionLine As String In {"hkCallBatmobile=B", "hkSwitchGun=X", "hkMinigun=D1", "hkRocket=D2", "hkDropGrenades=D3", "hkThrowFlames=Z", "hkReleaseSmoke=C", "sCarModel=ADMIRAL", "sBatmanModel=", "bBatmobileIndestructible=1", "bUseCustomRes=0", "custom_width=1680", "custom_height=1050"}
            Assert.Contains(optionLine, ini)
        Next
        Assert.Equal(2, Objects("cj_rpg_rocket").Length)
        Assert.Equal("", Run("draw"))
        Run("key B", "tick 1")
        Assert.Single(Cars("ADMIRAL"))
    End Sub

    <Fact>
    Public Sub Job01_CustomResolutionSetsTheScale()
        ' With the custom size 840 by 1050 the title sits at 10, 25 unscaled. At the 1280 by 720
        ' screen the same point becomes 10·1280/840 = 15.24 and 25·720/1050 = 17.14, as the next
        ' test checks.
        Start("[general]" & vbLf & "bUseCustomRes=1" & vbLf & "custom_width=840" & vbLf & "custom_height=1050" & vbLf)
        Dim frame As String = Run("console batmobile", "draw")
        Assert.Contains("draw text ""Batmobile"" at 10 25 ", frame)
    End Sub

    <Fact>
    Public Sub Job02_MenuOpensMovesWrapsAndCloses()
        Start()
        ' The command works with mixed case. The highlight line sits 17.14 below its row's text
        ' (44.57 to 61.71, 164.57 to 181.71); Up from the first row wraps to Close, Down wraps
        ' back, Back closes, and the script commands reopen and close.
        Dim frame As String = Run("console BatMobile", "draw")
        Assert.Contains("draw text ""Batmobile"" at 15.24 17.14", frame)
        Assert.Contains("draw text ""Call the Batmobile"" at 15.24 44.57", frame)
        Assert.Contains("draw text ""Close"" at 15.24 164.57", frame)
        Assert.Contains("draw line from 15.24 61.71 to 205.71 61.71", frame)
        Assert.Contains("to 205.71 181.71", Run("key Up", "draw"))
        Assert.Contains("to 205.71 61.71", Run("key Down", "draw"))
        Assert.Equal("", Run("key Back", "draw"))
        Assert.Contains("Batmobile", Run("script show", "draw"))
        Assert.Equal("", Run("script close", "draw"))
    End Sub

    <Fact>
    Public Sub Job03_CallSendsTheDriverAndItArrives()
        Start()
        ' The car is black and about 100 units from the player, with a driver inside and a yellow
        ' "Batmobile" blip. The drive order is not repeated on each tick: none in the next 50
        ' ticks, one on the tick after.
        Dim out As String = Run("key B", "tick 1")
        Dim car As Vehicle = Cars().Single
        Assert.Equal(ColorIndex.Black, car.Color)
        Assert.InRange(car.Position.DistanceTo(Character.Position), 99, 101)
        Dim driver As Ped = World.All.OfType(Of Ped).Single(Function(p) p.CurrentVehicle Is car)
        Assert.Equal("Batmobile", car.LastBlip.Name)
        Assert.Equal(BlipColor.Yellow, car.LastBlip.Color)
        Assert.Contains("TASK_CAR_MISSION_COORS_TARGET", out)
        Assert.DoesNotContain("TASK_CAR_MISSION_COORS_TARGET", Run("tick 50"))
        Assert.Contains("TASK_CAR_MISSION_COORS_TARGET", Run("tick 1"))
        ' Once the player is 14 units from the car, one tick gives the stop action, the driver
        ' gets out and is hidden, and the ready message is drawn.
        Run("goto " & Spot(car.Position + New Vector3(14, 0, 0)))
        Assert.Contains("TASK_CAR_TEMP_ACTION", Run("tick 1"))
        Assert.Null(driver.CurrentVehicle)
        Assert.False(driver.Visible)
        Assert.Contains("The Batmobile is ready.", Run("draw"))
    End Sub

    <Fact>
    Public Sub Job03_CallAgainSkipsKeepsOrReplaces()
        Start()
        Run("key B", "tick 1")
        Dim car As Vehicle = Cars().Single
        ' A second B while the car is on its way fades the screen and brings the car within 1 unit
        ' of the player with no one in it. A further B with the car healthy creates nothing and
        ' leaves it in place; with the engine at 0 the old car is deleted and one new car replaces
        ' it.
        Assert.Contains("fade out", Run("key B"))
        Assert.True(car.Position.DistanceTo(Character.Position) < 1)
        Assert.False(World.All.OfType(Of Ped).Any(Function(p) p.CurrentVehicle Is car))
        Dim kept As Vector3 = car.Position
        Assert.DoesNotContain("created", Run("key B", "tick 1"))
        Assert.Equal(kept, car.Position)
        car.EngineHealth = 0
        Run("key B")
        Assert.False(car.Exists)
        Assert.Single(Cars())
        ' If the new car is damaged by the next tick, the damaged message is drawn instead of
        ' sending it.
        Cars().Single.EngineHealth = 0
        Assert.Contains("The Batmobile is damaged, try again.", Run("tick 1", "draw"))
    End Sub

    <Fact>
    Public Sub Job04_GettingInArmsTheCarAndKeepsThePlayerIn()
        Start()
        ' Getting in attaches four hidden grenades and two guns, sets all five proofs (the default
        ' bBatmobileIndestructible=1), stops windscreen ejection and drag-out, and hides the blip.
        ' Leaving and 41 ticks undo those and show the blip as arrow and map.
        Dim car As Vehicle = InBatmobile()
        Dim grenades As GTA.Object() = Objects("w_grenade")
        Assert.Equal(4, grenades.Count(Function(g) g.AttachedTo Is car AndAlso Not g.Visible))
        Assert.Equal(2, Objects("w_mp5").Count(Function(g) g.AttachedTo Is car))
        Assert.Equal("True,True,True,True,True", car.Proofs)
        Assert.False(Character.WillFlyThroughWindscreen)
        Assert.False(Character.CanBeDraggedOutOfVehicle)
        Assert.Equal(BlipDisplay.Hidden, car.LastBlip.Display)
        Run("leave", "tick 41")
        Assert.True(Character.WillFlyThroughWindscreen)
        Assert.True(Character.CanBeDraggedOutOfVehicle)
        Assert.Equal(BlipDisplay.ArrowAndMap, car.LastBlip.Display)
    End Sub

    <Fact>
    Public Sub Job05_WeaponsAreChosenOnlyInTheBatmobile()
        Start()
        ' Row 1 refuses outside the car. Once inside, X steps to Minigun and Enter on the
        ' still-open row to Rocket, each shown in the status text and in the row label; D3, D1 and
        ' D2 pick Bomb, Minigun and Rocket directly.
        Assert.Contains("You need to be inside the Batmobile to do this.", Run(ChooseRow(1)))
        InBatmobile()
        Dim frame As String = Run("key X", "draw")
        Assert.Contains("Batmobile weapon system: Minigun", frame)
        Assert.Contains("Switch gun: Minigun", frame)
        frame = Run("key Enter", "draw")
        Assert.Contains("Batmobile weapon system: Rocket", frame)
        Assert.Contains("Switch gun: Rocket", frame)
        Assert.Contains("Batmobile weapon system: Bomb", Run("key D3", "draw"))
        Assert.Contains("Batmobile weapon system: Minigun", Run("key D1", "draw"))
        Assert.Contains("Batmobile weapon system: Rocket", Run("key D2", "draw"))
    End Sub

    <Fact>
    Public Sub Job06_MinigunRisesFiresAlongTheCameraAndSinks()
        Start()
        Dim car As Vehicle = InBatmobile()
        Dim gun As GTA.Object = Objects("w_mp5").First
        Dim restZ As Single = gun.Position.Z
        Run("aim " & Spot(car.Position + New Vector3(40, 40, 0)))
        ' Holding Attack for 30 ticks with the Minigun raises the gun and gives the shot sound,
        ' tracer and muzzle effect. The bullet ends more than 50 units further in X and Y than it
        ' starts, past the spot 40, 40 away that the camera aims at; switching to Rocket and 12
        ' ticks lowers the gun again.
        Dim out As String = Run("key D1", "hold Attack", "tick 30", "release Attack")
        Dim raisedZ As Single = gun.Position.Z
        Assert.True(raisedZ > restZ)
        Assert.Contains("heli_minigun_shot", out)
        Assert.Contains("wpn_bullet_trace", out)
        Assert.Contains("muz_minigun", out)
        Dim shot As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(out, "FIRE_SINGLE_BULLET\((-?[\d.]+), (-?[\d.]+), [^,]+, (-?[\d.]+), (-?[\d.]+),")
        Assert.True(shot.Success)
        Assert.True(Val(shot.Groups(3).Value) - Val(shot.Groups(1).Value) > 50)
        Assert.True(Val(shot.Groups(4).Value) - Val(shot.Groups(2).Value) > 50)
        Run("key D2", "tick 12")
        Assert.True(gun.Position.Z < raisedZ)
    End Sub

    <Fact>
    Public Sub Job07_RocketsLockFlyExplodeAndReturn()
        Start()
        Dim car As Vehicle = InBatmobile()
        Run("spawn car ADMIRAL " & Spot(car.Position + New Vector3(0, 30, 0)))
        Dim target As Vehicle = Cars("ADMIRAL").Single
        Run("aim " & Spot(target.Position))
        ' D2 and 12 ticks get the launchers ready, one tick of Attack fires at the locked car 30
        ' units north, and 80 ticks let the rocket land. The lock marker is drawn, the single
        ' explosion lands within 3 units of the target, and both rocket objects end attached to
        ' the car again.
        Dim out As String = Run("key D2", "tick 12", "hold Attack", "tick 1", "release Attack", "tick 80")
        Assert.Equal(2, Objects("w_rocket").Count(Function(b) b.AttachedTo Is car))
        Assert.Contains("DRAW_CHECKPOINT(", out)
        Assert.True(Points(out, "explosion Rocket at").Single.DistanceTo(target.Position) < 3)
        Assert.Equal(2, Objects("cj_rpg_rocket").Count(Function(r) r.AttachedTo Is car))
    End Sub

    <Fact>
    Public Sub Job07_WithoutLockLeftThenRightFlyAlongTheCamera()
        Start()
        Dim car As Vehicle = InBatmobile()
        Run("aim " & Spot(car.Position + New Vector3(100, 0, 0)))
        ' With the camera aimed 100 units east and no lock, two presses 21 ticks apart launch two
        ' different rocket objects. Both explode more than 40 units east of the car and within 5
        ' units of its Y.
        Dim out As String = Run("key D2", "tick 12", "hold Attack", "tick 1", "release Attack", "tick 20", "hold Attack", "tick 1", "release Attack", "tick 110")
        Dim launched As String() = Text.RegularExpressions.Regex.Matches(out, "START_PTFX_ON_OBJ\(""weap_rocket_player"", (Object#\d+)").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value).ToArray
        Assert.Equal(2, launched.Distinct.Count)
        Dim booms As List(Of Vector3) = Points(out, "explosion Rocket at")
        Assert.Equal(2, booms.Count)
        Assert.All(booms, Sub(b) Assert.True(b.X - car.Position.X > 40 AndAlso Math.Abs(b.Y - car.Position.Y) < 5))
    End Sub

    <Fact>
    Public Sub Job08_BombsReleaseThenDetonateOrExplodeByThemselves()
        Start()
        Dim car As Vehicle = InBatmobile()
        ' One press drops all four bombs with a beep each and no explosion; they come loose and
        ' visible, and two ticks later a corona is drawn. A second press sets off all four and
        ' they return, attached and hidden.
        Dim out As String = Run("hold Attack", "tick 3", "release Attack", "tick 1")
        Assert.Equal(4, Count(out, "gm1_car_bomb_place_bomb_mt_beep"))
        Assert.Equal(0, Count(out, "explosion"))
        Assert.True(Objects("w_grenade").All(Function(g) g.AttachedTo Is Nothing AndAlso g.Visible))
        Assert.Contains("draw_corona(", Run("tick 2"))
        out = Run("hold Attack", "tick 1", "release Attack", "tick 1")
        Assert.Equal(4, Count(out, "explosion Rocket"))
        Assert.True(Objects("w_grenade").All(Function(g) g.AttachedTo Is car AndAlso Not g.Visible))
        ' Dropped again and left alone, the four bombs explode by themselves within 101 ticks and
        ' return to the car.
        Run("hold Attack", "tick 1", "release Attack")
        out = Run("tick 101")
        Assert.Equal(4, Count(out, "explosion Rocket"))
        Assert.True(Objects("w_grenade").All(Function(g) g.AttachedTo Is car))
    End Sub

    <Fact>
    Public Sub Job09_FlamesBurnBehindTheCarWhileTheCooldownRuns()
        Start()
        Dim car As Vehicle = InBatmobile()
        ' Z starts the flame effect and its sound; a second Z right after starts neither. Over 100
        ' ticks fires come in groups of five, at least ten in all, each 3.9 to 14.1 units behind
        ' the car in Y, since heading 0 faces +Y; 20 more ticks bring none.
        Dim out As String = Run("key Z")
        Assert.Contains("TRIGGER_PTFX_ON_VEH(""shot_directed_flame""", out)
        Assert.Contains("PLAY_SOUND_FROM_VEHICLE(-1, ""shot_directed_flame""", out)
        Assert.DoesNotContain("shot_directed_flame", Run("key Z"))
        out = Run("tick 100")
        Dim fires As List(Of Vector3) = Points(out, "fire at")
        Assert.True(fires.Count >= 10 AndAlso fires.Count Mod 5 = 0)
        Assert.All(fires, Sub(f) Assert.InRange(car.Position.Y - f.Y, 3.9F, 14.1F))
        Assert.DoesNotContain("fire at", Run("tick 20"))
    End Sub

    <Fact>
    Public Sub Job10_SmokeGrowsHidesThePlayerAndRecharges()
        Start()
        Dim car As Vehicle = InBatmobile()
        ' C and 60 ticks give two steam bursts and five mist starts, and a mist is started again
        ' after the last stop, so the cloud is renewed rather than ended. The player stays
        ' ignored, and C again only shows the recharge text.
        Dim out As String = Run("key C", "tick 60")
        Assert.Equal(2, Count(out, "TRIGGER_PTFX_ON_VEH(""shot_directed_steam"""))
        Assert.Equal(5, Text.RegularExpressions.Regex.Matches(out, "START_PTFX\(""water_carwash_mist"", [^)]*, 1\) =").Count)
        Assert.Contains("START_PTFX(""water_carwash_mist""", out.Substring(out.LastIndexOf("stop_ptfx")))
        Assert.True(Game.LocalPlayer.IgnoredByEveryone)
        Assert.Contains("Recharging smoke...", Run("key C", "draw"))
        ' Leaving the car and moving 60 units away for 110 ticks ends the player being ignored.
        Run("leave", "goto " & Spot(car.Position + New Vector3(60, 0, 0)), "tick 110")
        Assert.False(Game.LocalPlayer.IgnoredByEveryone)
        Start()
        InBatmobile()
        ' Leaving 5 ticks after C must cause no error and still give five mist starts.
        out = Run("key C", "tick 5", "leave", "tick 50")
        Assert.DoesNotContain("error in", out)
        Assert.Equal(5, Text.RegularExpressions.Regex.Matches(out, "START_PTFX\(""water_carwash_mist"", [^)]*, 1\) =").Count)
    End Sub

    <Fact>
    Public Sub Job11_FixTiresInTheBatmobile()
        Start()
        Dim car As Vehicle = InBatmobile()
        car.BurstTires.Add(VehicleWheel.FrontLeft)
        car.BurstTires.Add(VehicleWheel.RearRight)
        ' Row 4 repairs both burst tires at once.
        Assert.Contains("Tires fixed!", Run(ChooseRow(4)))
        Assert.Empty(car.BurstTires)
    End Sub

    <Fact>
    Public Sub Job12_PlayerModelSwapsAndComesBackDressed()
        Start()
        Run("clothes 2 3 1")
        ' Row 5 swaps to the multiplayer model and renames itself to Restore; Enter brings back
        ' PLAYER with the clothes set before the swap, drawable 3, texture 1 in component 2.
        Assert.Contains("Restore player model", Run(ChooseRow(5)))
        Assert.Equal("M_Y_MULTIPLAYER", Character.Model.ToString)
        Assert.Contains("Change player model", Run("key Enter", "draw"))
        Assert.Equal("PLAYER", Character.Model.ToString)
        Assert.Equal(3, Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", Character, 2))
        Assert.Equal(1, Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", Character, 2))
    End Sub

    <Fact>
    Public Sub Job13_IndestructibleIsToggledSavedAndApplied()
        Start()
        ' Row 6 turns the option off and writes 0 to the file, so the car gets only the first two
        ' proofs; Enter turns it back on, applies all five to the car at once and writes 1.
        Assert.Contains("Indestructible: False", Run(ChooseRow(6)))
        Assert.Contains("bBatmobileIndestructible=0", File.ReadAllText(IniPath))
        Dim car As Vehicle = InBatmobile()
        Assert.Equal("True,True,False,False,False", car.Proofs)
        Assert.Contains("Indestructible: True", Run("key Enter", "draw"))
        Assert.Equal("True,True,True,True,True", car.Proofs)
        Assert.Contains("bBatmobileIndestructible=1", File.ReadAllText(IniPath))
    End Sub

    <Fact>
    Public Sub Job14_BoostPushesBackAndPressesDown()
        Start()
        Dim car As Vehicle = InBatmobile()
        ' Forward with Sprint for 20 ticks pushes the car to a Y velocity above 1 with jet sounds,
        ' a corona and a muzzle effect. Backward at speed 20 slows the car, and MoveLeft at speed
        ' 50 gives a downward Z velocity.
        Dim out As String = Run("hold MoveForward", "hold Sprint", "tick 20", "release MoveForward", "release Sprint")
        Assert.True(car.Velocity.Y > 1)
        Assert.Contains("JETS_AMBIENT_IDLES_LIGHT_JET", out)
        Assert.Contains("VEHICLES_AMBIENT_JETS_MIDRANGE_PHASE_JET_1", out)
        Assert.Contains("draw_corona(", out)
        Assert.Contains("TRIGGER_PTFX_ON_VEH(""muz_minigun""", out)
        car.Velocity = car.Direction * 20
        Run("hold MoveBackward", "tick 1", "release MoveBackward")
        Assert.True(car.Speed < 20)
        car.Velocity = car.Direction * 50
        Run("hold MoveLeft", "tick 1", "release MoveLeft")
        Assert.True(car.Velocity.Z < 0)
    End Sub

    <Fact>
    Public Sub Job15_FiringScaresCiviliansAndCopsRaiseTheWantedLevel()
        Start()
        Dim car As Vehicle = InBatmobile()
        ' A cop 10 units east, a ganger 10 units north and a driven car 30 units north. Flames
        ' make the ganger flee and the driver cruise while the cop does not flee, and the wanted
        ' level goes from 0 to 2.
        Run("spawn cop M_Y_COP " & Spot(car.Position + New Vector3(10, 0, 0)), "spawn ped M_Y_GANGER " & Spot(car.Position + New Vector3(0, 10, 0)), "spawn car ADMIRAL " & Spot(car.Position + New Vector3(0, 30, 0)), "spawn ped M_Y_DRIVER " & Spot(car.Position + New Vector3(0, 30, 0)))
        World.All.OfType(Of Ped).Single(Function(p) p.Model.ToString = "M_Y_DRIVER").WarpIntoVehicle(Cars("ADMIRAL").Single, VehicleSeat.Driver)
        Dim out As String = Run("key Z", "tick 25")
        Assert.Equal(2, Game.LocalPlayer.WantedLevel)
        Assert.Contains("M_Y_GANGER: FleeFromChar", out)
        Assert.Contains("M_Y_DRIVER: CruiseWithVehicle", out)
        Assert.DoesNotContain("M_Y_COP: FleeFromChar", out)
        ' The level rises from 1 to 2 but stays at 3, so firing lifts it to at least 2 and never
        ' lowers it; the 80 ticks first let the flame cooldown end.
        Game.LocalPlayer.WantedLevel = 1
        Run("tick 80", "key Z", "tick 25")
        Assert.Equal(2, Game.LocalPlayer.WantedLevel)
        Game.LocalPlayer.WantedLevel = 3
        Run("tick 80", "key Z", "tick 25")
        Assert.Equal(3, Game.LocalPlayer.WantedLevel)
    End Sub

    <Fact>
    Public Sub Job16_MessagesShowCentredForTheirTime()
        Start()
        Dim car As Vehicle = InBatmobile()
        ' The message text is padded with four spaces and drawn at 594.29, 651.43, which is 390,
        ' 950 scaled by 1280/840 and 720/1050. Its backing rectangle is centred at 640, full
        ' screen width.
        Dim frame As String = Run(ChooseRow(4))
        Assert.Contains("draw text ""Tires fixed!    "" at 594.29 651.43", frame)
        Assert.Contains("draw rectangle at 640 658.97 size 1280", frame)
        ' Together with the drawing at ChooseRow, draws 1 to 100 show the message and the 101st
        ' does not, so it lasts 100 frames.
        For i As Integer = 2 To 100
            Assert.Contains("Tires fixed!", Run("draw"))
        Next
        Assert.DoesNotContain("Tires fixed!", Run("draw"))
    End Sub
End Class
