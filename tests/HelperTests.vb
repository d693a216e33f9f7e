'' The rules of the helper classes that other scripts call, each through the stand-in world.
Public Class HelperTests
    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts from an empty world with
        ' a new player at the origin, a clock at 0 and a random generator seeded with 1.
        World.Reset()
    End Sub

    ''' <summary>
    ''' Each row gets the upper-cased name as its second text, which is what the frame checks later
    ''' find quoted, such as "A" and "B".
    ''' </summary>
    Private Shared Function NewMenu(ByVal ParamArray names() As String) As Menuz
        Dim m As New Menuz("T", Game.LocalPlayer)
        For Each n As String In names
            m.addItem(n, n.ToUpper, "")
        Next
        Return m
    End Function

    <Fact>
    Public Sub Menuz_UpAndDownWrapOnlyWhenShownAndOnlyEnterChooses()
        ' Before Show, Up does nothing (index stays 0); once shown, Up from row 0 of three wraps
        ' to 2 and Down from 2 wraps to 0. Only Enter returns True, and it takes control from the
        ' player until up to ten main_tick calls give it back.
        Dim m As Menuz = NewMenu("a", "b", "c")
        Assert.False(m.keydown(Keys.Up))
        Assert.Equal(0, m.index)
        m.Show()
        Assert.False(m.keydown(Keys.Up))
        Assert.Equal(2, m.index)
        Assert.False(m.keydown(Keys.Down))
        Assert.Equal(0, m.index)
        Assert.False(m.keydown(Keys.A))
        Assert.True(m.keydown(Keys.Enter))
        Assert.False(Game.LocalPlayer.CanControlCharacter)
        For i As Integer = 1 To 10
            m.main_tick()
        Next
        Assert.True(Game.LocalPlayer.CanControlCharacter)
    End Sub

    <Fact>
    Public Sub Menuz_RemoveAndUpdateByNameOrHighlightedRow()
        ' Rows are a, b, c, b with row 2 (c) highlighted: the update by name changes just one of
        ' the two b rows, so "B2" and a plain "B" are both drawn, and the empty name targets the
        ' highlighted row, giving "C2".
        Dim m As Menuz = NewMenu("a", "b", "c", "b")
        m.Show()
        m.index = 2
        m.updateDescription("b", "B2")
        m.updateDescription("", "C2")
        m.updateAdditionalDescription("a", "+")
        Dim frame As String = Capture(Sub() m.Tick(New Graphics()))
        Assert.Contains("""A+""", frame)
        Assert.Contains("""B2""", frame)
        Assert.Contains("""C2""", frame)
        Assert.Contains("""B""", frame)
        ' remove("b") leaves a, c, b, so row 2 is now the second b, and remove() takes it, leaving
        ' a and c: count 2, with neither b text drawn and "C2" kept.
        m.remove("b")
        m.remove()
        Assert.Equal(2, m.count)
        frame = Capture(Sub() m.Tick(New Graphics()))
        Assert.DoesNotContain("B2", frame)
        Assert.DoesNotContain("""B""", frame)
        Assert.Contains("""C2""", frame)
        Assert.Equal("x", m.getKeyInput(Keys.X))
    End Sub

    <Fact>
    Public Sub Menuz_KeyInputWithBackspaceShiftAndDigitsOnly()
        ' Typed text builds up per row: Shift turns B into "B", D1 into "!" and OemMinus into "_",
        ' Up adds nothing and Back drops the last character. Row 1 starts empty, ignores letters,
        ' and counts both D4 and NumPad2 as digits.
        Dim m As Menuz = NewMenu("text", "number")
        Assert.Equal("a", m.getKeyInput(Keys.A))
        Game.HeldKeys.Add(Keys.ShiftKey)
        Assert.Equal("aB", m.getKeyInput(Keys.B))
        Assert.Equal("aB!", m.getKeyInput(Keys.D1))
        Assert.Equal("aB!_", m.getKeyInput(Keys.OemMinus))
        Game.HeldKeys.Remove(Keys.ShiftKey)
        Assert.Equal("aB!_ ", m.getKeyInput(Keys.Space))
        Assert.Equal("aB!_ ", m.getKeyInput(Keys.Up))
        Assert.Equal("aB!_", m.getKeyInput(Keys.Back))
        m.index = 1
        Assert.Equal("", m.getKeyInputNumeric(Keys.Back))
        Assert.Equal("", m.getKeyInputNumeric(Keys.A))
        Assert.Equal("4", m.getKeyInputNumeric(Keys.D4))
        Assert.Equal("42", m.getKeyInputNumeric(Keys.NumPad2))
        Assert.Equal("4", m.getKeyInputNumeric(Keys.Back))
    End Sub

    '' Ticks the rocket as the script does; the tick it explodes on, or one past the last.
    Private Shared Function Fly(ByVal r As Rocket, ByVal ticks As Integer) As Integer
        For i As Integer = 1 To ticks
            World.Advance(10)
            r.Tick()
            If Not r.launched Then Return i
        Next
        Return ticks + 1
    End Function

    <Fact>
    Public Sub Rocket_ShotAtALockedVehicleFliesToItAndExplodesThere()
        ' The rocket starts 1 unit above the origin and the locked target is 25 units north; a
        ' second shoot in flight prints nothing. It must explode within 3 units of the target,
        ' push both the target and the ped 1 unit aside, and hide its object.
        Dim r As New Rocket("cj_rpg_rocket", 0, New Vector3(0, 0, 1))
        Dim target As Vehicle = World.CreateVehicle("ADMIRAL", New Vector3(0, 25, 0))
        Dim ped As Ped = World.CreatePed("M_Y_GANGER", New Vector3(1, 26, 0))
        r.setTarget_Vehicle(target)
        Dim out As String = Capture(Sub()
                                        r.shoot(New Vector3(0, 0, 1))
                                        Assert.Equal("", Capture(Sub() r.shoot(New Vector3(0, 0, 1))))
                                        Assert.True(Fly(r, 100) < 100)
                                    End Sub)
        Assert.True(Points(out, "explosion Rocket at").Single.DistanceTo(target.Position) < 3)
        Assert.True(ped.Velocity.Length > 0)
        Assert.True(target.Velocity.Length > 0)
        Assert.False(r.r.Visible)
    End Sub

    <Fact>
    Public Sub Rocket_ArmsAtOnceOnlyWithoutTargetAndTimesOut()
        ' The idle rocket, with no target, explodes on its first tick because a ped is 1 unit
        ' away. The aimed one heads for a point 1000 units off, passes the ped without exploding,
        ' and stops at tick 100, i.e. after 1000 ms.
        World.CreatePed("M_Y_GANGER", New Vector3(101, 0, 0))
        Dim idle As New Rocket("cj_rpg_rocket", 0, New Vector3(100, 0, 1))
        Dim aimed As New Rocket("cj_rpg_rocket", 0, New Vector3(100, 0, 1))
        aimed.setTarget_Vector(New Vector3(100, 1000, 1))
        idle.shoot(New Vector3(100, 0, 1))
        aimed.shoot(New Vector3(100, 0, 1))
        Assert.Equal(1, Fly(idle, 1))
        Assert.Equal(100, Fly(aimed, 101))
        Assert.False(aimed.launched)
    End Sub

    <Fact>
    Public Sub ObjectsHandler_HideParksAtTheAnchorOnceAndReleaseLetsGo()
        ' A second createObjects keeps the same anchor, which is frozen, hidden and without
        ' collision. Hiding each entity twice still records it once: the three lists total 3, and
        ' 0 after release.
        Dim oh As New ObjectsHandler
        Assert.True(oh.createObjects())
        Dim anchor As GTA.Object = oh.attachMaster
        Assert.True(oh.createObjects())
        Assert.Same(anchor, oh.attachMaster)
        Assert.True(anchor.FreezePosition AndAlso Not anchor.Visible AndAlso Not anchor.Collision)
        Dim o As GTA.Object = oh.createObject("cj_dart_1", New Vector3(5, 5, 0))
        Dim v As Vehicle = oh.createVehicle("", New Vector3(9, 9, 0))
        Dim p As Ped = oh.createPed("M_Y_GANGER", New Vector3(7, 7, 0))
        For i As Integer = 1 To 2
            oh.hideObject(o)
            oh.hideVehicle(v)
            oh.hidePed(p)
        Next
        Assert.Equal(1, oh.objects.Count + oh.vehicles.Count + oh.peds.Count - 2)
        For Each e As Entity In New Entity() {o, v, p}
            Assert.Same(anchor, e.AttachedTo)
            Assert.Equal(anchor.Position, e.Position)
            Assert.False(e.Visible)
        Next
        ' From these assertions, the first release flag sets collision and the second sets
        ' visibility: the object ends visible without collision, the vehicle with collision, and
        ' the ped hidden.
        oh.releaseObject(o, False, True)
        oh.releaseVehicle(v, True, True)
        oh.releasePed(p, True, False)
        Assert.Equal(0, oh.objects.Count + oh.vehicles.Count + oh.peds.Count)
        Assert.True(o.AttachedTo Is Nothing AndAlso v.AttachedTo Is Nothing AndAlso p.AttachedTo Is Nothing)
        Assert.True(o.Visible AndAlso Not o.Collision AndAlso v.Collision AndAlso Not p.Visible)
    End Sub

    <Fact>
    Public Sub ClothesBackup_AnOutfitComesBackAfterAChange()
        ' The backup is taken with component 2 at drawable 3, texture 1, and prop 0 at 5. Reload
        ' puts those back, returns component 3 to its backed-up 0, and clears prop 1, which was
        ' unset at backup, to -1.
        Dim p As Ped = Game.LocalPlayer.Character
        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 2, 3, 1)
        Native.Function.Call("SET_CHAR_PROP_INDEX", p, 0, 5)
        Dim backup As New ClothesBackup
        backup.getClothesInfo(p)
        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 2, 0, 0)
        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 3, 4, 4)
        Native.Function.Call("SET_CHAR_PROP_INDEX", p, 1, 7)
        backup.reloadClothesInfo(p)
        Assert.Equal(3, Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 2))
        Assert.Equal(1, Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, 2))
        Assert.Equal(0, Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 3))
        Dim prop As New Native.Pointer(GetType(Integer))
        Native.Function.Call("GET_CHAR_PROP_INDEX", p, 0, prop)
        Assert.Equal(5, prop.Value)
        Native.Function.Call("GET_CHAR_PROP_INDEX", p, 1, prop)
        Assert.Equal(-1, prop.Value)
    End Sub

    <Fact>
    Public Sub SomeNativeCalls_WantedLevelIsTheHighest()
        Dim calls As New SomeNativeCalls
        ' Each level from 0 to 6 set on the player reads back unchanged.
        For level As Integer = 0 To 6
            Game.LocalPlayer.WantedLevel = level
            Assert.Equal(level, calls.getWantedLevel)
        Next
    End Sub

    <Fact>
    Public Sub SomeNativeCalls_AnimSetsLoadAndTargetMarkersStartOnTheSecondCall()
        Dim calls As New SomeNativeCalls
        ' With the default argument the set loads; with 0 as the second argument the call gives
        ' False.
        Assert.True(calls.loadAnimSet("veh@std"))
        Assert.False(calls.loadAnimSet("veh@other", 0))
        Dim ped As Ped = World.CreatePed("M_Y_GANGER", New Vector3(0, 50, 0))
        Dim car As Vehicle = World.CreateVehicle("ADMIRAL", New Vector3(0, 80, 0))
        ' The first call for a target draws no coronas; the second draws four, each within 0.3 of
        ' the ped's head, and with no ped five coronas are drawn.
        Assert.DoesNotContain("draw_corona", Capture(Sub() calls.drawTargetHUD(ped, car, 255, 0, 0)))
        Dim marks As String = Capture(Sub() calls.drawTargetHUD(ped, car, 255, 0, 0))
        Assert.Equal(4, Count(marks, "draw_corona"))
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(marks, "draw_corona\((-?[\d.]+), (-?[\d.]+), (-?[\d.]+)")
            Assert.True(New Vector3(CSng(Val(m.Groups(1).Value)), CSng(Val(m.Groups(2).Value)), CSng(Val(m.Groups(3).Value))).DistanceTo(ped.GetBonePosition(Bone.Head)) < 0.3)
        Next
        Assert.Equal(5, Count(Capture(Sub() calls.drawTargetHUD(Nothing, car, 255, 0, 0)), "draw_corona"))
    End Sub
End Class
