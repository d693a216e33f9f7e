'' Stand-in for the game's script host (namespace GTA): not the real host, not the game.
'' Native calls: each is printed with its arguments and answer. The natives that the
'' script reads answer from the stand-in world; every other native does nothing.
Namespace GTA.Native

    Public Class Pointer
        Public Property Value As Object
        Public Sub New(ByVal type As Type)
            Value = If(type.IsValueType, Activator.CreateInstance(type), Nothing)
        End Sub
        Public Overrides Function ToString() As String
            Return "Pointer(" & Convert.ToString(Value, CultureInfo.InvariantCulture) & ")"
        End Function
    End Class

    Public NotInheritable Class [Function]
        Private Sub New()
        End Sub

        Private Shared lastId As Integer
        Private Shared ReadOnly loadedAnims As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Shared Sub [Call](ByVal name As String, ByVal ParamArray args() As Object)
            Run(name, args)
        End Sub

        ''' <summary>
        ''' Any native that the stub does not answer gives Nothing, so the caller gets the default
        ''' of T (0, False or Nothing) rather than a value from the game.
        ''' </summary>
        Public Shared Function [Call](Of T)(ByVal name As String, ByVal ParamArray args() As Object) As T
            Dim answer As Object = Run(name, args)
            If answer Is Nothing Then Return Nothing
            Return CType(answer, T)
        End Function

        Private Shared Function Text(ByVal value As Object) As String
            If TypeOf value Is String Then Return """" & CStr(value) & """"
            If TypeOf value Is Single OrElse TypeOf value Is Double Then Return CDbl(value).ToString("0.###", CultureInfo.InvariantCulture)
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Num(ByVal value As Object) As Single  '' A Pointer is no number
            Return Convert.ToSingle(value, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Vec(ByVal args() As Object, ByVal first As Integer) As Vector3
            Return New Vector3(Num(args(first)), Num(args(first + 1)), Num(args(first + 2)))
        End Function

        Private Shared Function Run(ByVal name As String, ByVal args() As Object) As Object
            Dim answer As Object = Nothing
            Dim e As Entity = If(args.Length > 0, TryCast(args(0), Entity), Nothing)
            Dim p As Ped = TryCast(e, Ped)
            Select Case name.ToUpperInvariant
                Case "GET_CHAR_DRAWABLE_VARIATION"
                    answer = If(p.Drawable.ContainsKey(CInt(args(1))), p.Drawable(CInt(args(1))), 0)
                Case "GET_CHAR_TEXTURE_VARIATION"
                    answer = If(p.Textures.ContainsKey(CInt(args(1))), p.Textures(CInt(args(1))), 0)
                Case "GET_CHAR_PROP_INDEX"
                    DirectCast(args(2), Pointer).Value = If(p.Props.ContainsKey(CInt(args(1))), p.Props(CInt(args(1))), -1)
                Case "SET_CHAR_COMPONENT_VARIATION"
                    p.Drawable(CInt(args(1))) = CInt(Num(args(2)))
                    p.Textures(CInt(args(1))) = CInt(Num(args(3)))
                Case "SET_CHAR_DEFAULT_COMPONENT_VARIATION"
                    p.Drawable.Clear()
                    p.Textures.Clear()
                Case "SET_CHAR_PROP_INDEX"  '' A negative index names no prop and changes nothing
                    If Num(args(2)) >= 0 Then p.Props(CInt(args(1))) = CInt(Num(args(2)))
                Case "CLEAR_ALL_CHAR_PROPS"
                    p.Props.Clear()
                Case "GET_SOUND_ID", "START_PTFX", "START_PTFX_ON_PED", "START_PTFX_ON_PED_BONE", "START_PTFX_ON_OBJ", "START_PTFX_ON_VEH"
                    ' Sound ids and effect ids share one counter that counts up from 1, and no
                    ' sound or effect is started.
                    lastId += 1
                    answer = lastId
                Case "ALTER_WANTED_LEVEL_NO_DROP"
                    DirectCast(args(0), Player).PendingWantedLevel = CInt(args(1))
                Case "APPLY_WANTED_LEVEL_CHANGE_NOW"
                    Dim pl As Player = DirectCast(args(0), Player)
                    pl.WantedLevel = pl.PendingWantedLevel
                Case "IS_WANTED_LEVEL_GREATER"
                    answer = DirectCast(args(0), Player).WantedLevel > CInt(args(1))
                Case "IS_VEH_DRIVEABLE"
                    ' In this stub a vehicle is driveable if it exists and its EngineHealth is
                    ' above zero; no other condition is checked.
                    answer = e IsNot Nothing AndAlso e.Exists AndAlso DirectCast(e, Vehicle).EngineHealth > 0
                Case "SET_OBJECT_RECORDS_COLLISIONS"
                    DirectCast(e, [Object]).RecordsCollisions = CBool(args(1))
                Case "HAS_OBJECT_COLLIDED_WITH_ANYTHING"  '' Only while collisions are recorded
                    Dim pos As Vector3 = e.Position
                    answer = DirectCast(e, [Object]).RecordsCollisions AndAlso (pos.Z <= 0 OrElse World.Entities.Any(Function(o) (TypeOf o Is Ped OrElse TypeOf o Is Vehicle) AndAlso o IsNot e.AttachedTo AndAlso o.Position.DistanceTo(pos) <= 2))
                Case "REQUEST_ANIMS"
                    loadedAnims.Add(CStr(args(0)))
                Case "HAVE_ANIMS_LOADED"
                    answer = loadedAnims.Contains(CStr(args(0)))
                Case "ATTACH_OBJECT_TO_CAR", "ATTACH_OBJECT_TO_OBJECT", "ATTACH_CAR_TO_OBJECT", "ATTACH_PED_TO_OBJECT"
                    e.AttachTo(DirectCast(args(1), Entity), Vec(args, 3), Vec(args, 6))
                Case "DETACH_OBJECT", "DETACH_CAR"
                    e.Detach()
                Case "SET_CAR_COLLISION", "SET_CHAR_COLLISION"
                    e.Collision = CBool(args(1))
                Case "FIX_CAR"
                    DirectCast(e, Vehicle).Repair()
            End Select
            World.Say("native " & name & "(" & String.Join(", ", args.Select(AddressOf Text)) & ")" & If(answer Is Nothing, "", " = " & Text(answer)))
            Return answer
        End Function
    End Class

End Namespace
