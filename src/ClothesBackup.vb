' Saves a ped's current outfit and puts it back later. getClothesInfo reads the drawable and
' texture variation of components 0, 1, 2, 4, 5, 7 and 9 into paired fields, and the prop index of
' slots 0 to 8 into Pointer cells. reloadClothesInfo writes those same values back to the ped it
' is given. Call getClothesInfo first, because reloadClothesInfo applies whatever the fields
' currently hold.
Imports GTA
Imports GTA.Native
Public Class ClothesBackup
    ''' <summary>
    ''' The digit in each name is the component number: pl_mvarN holds the drawable and pl_tvarN the
    ''' texture of component N, so pl_mvar4 and pl_tvar4 are applied together.
    ''' </summary>
    Dim pl_mvar0, pl_mvar1, pl_mvar2, pl_mvar4, pl_mvar5, pl_mvar7, pl_mvar9, pl_tvar0, pl_tvar1, pl_tvar2 As Short
    Dim pl_tvar4, pl_tvar5, pl_tvar7, pl_tvar9 As Short
    Dim prop(9) As Pointer


    Sub New()
        ' The prop query native writes its result through a Pointer, so one Int32 cell per slot 0
        ' to 8 is allocated once here and reused by every snapshot.
        For i As Short = 0 To 8
            prop(i) = New Pointer(GetType(Int32))
        Next

    End Sub

    Sub getClothesInfo(ByVal p As Ped)

        pl_mvar0 = [Function].Call(Of Int32)("GET_CHAR_DRAWABLE_VARIATION", p, 0)
        pl_mvar1 = [Function].Call(Of Int32)("GET_CHAR_DRAWABLE_VARIATION", p, 1)
        pl_mvar2 = [Function].Call(Of Int32)("GET_CHAR_DRAWABLE_VARIATION", p, 2)
        pl_mvar4 = [Function].Call(Of Int32)("GET_CHAR_DRAWABLE_VARIATION", p, 4)
        pl_mvar5 = [Function].Call(Of Int32)("GET_CHAR_DRAWABLE_VARIATION", p, 5)
        pl_mvar7 = [Function].Call(Of Int32)("GET_CHAR_DRAWABLE_VARIATION", p, 7)
        pl_mvar9 = [Function].Call(Of Int32)("GET_CHAR_DRAWABLE_VARIATION", p, 9)

        pl_tvar0 = [Function].Call(Of Int32)("GET_CHAR_TEXTURE_VARIATION", p, 0)
        pl_tvar1 = [Function].Call(Of Int32)("GET_CHAR_TEXTURE_VARIATION", p, 1)
        pl_tvar2 = [Function].Call(Of Int32)("GET_CHAR_TEXTURE_VARIATION", p, 2)
        pl_tvar4 = [Function].Call(Of Int32)("GET_CHAR_TEXTURE_VARIATION", p, 4)
        pl_tvar5 = [Function].Call(Of Int32)("GET_CHAR_TEXTURE_VARIATION", p, 5)
        pl_tvar7 = [Function].Call(Of Int32)("GET_CHAR_TEXTURE_VARIATION", p, 7)
        pl_tvar9 = [Function].Call(Of Int32)("GET_CHAR_TEXTURE_VARIATION", p, 9)

        For i As Short = 0 To 8
            [Function].Call("GET_CHAR_PROP_INDEX", p, i, prop(i))
        Next

    End Sub
    Sub reloadClothesInfo(ByRef p As Ped)
        ' Resetting to the default variation first leaves components outside the saved set (3, 6
        ' and 8) at their defaults instead of at whatever the ped wore before.
        [Function].Call("SET_CHAR_DEFAULT_COMPONENT_VARIATION", p)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 0, pl_mvar0, pl_tvar0)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 1, pl_mvar1, pl_tvar1)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 2, pl_mvar2, pl_tvar2)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 4, pl_mvar4, pl_tvar4)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 5, pl_mvar5, pl_tvar5)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 7, pl_mvar7, pl_tvar7)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 9, pl_mvar9, pl_tvar9)
        ' Props are cleared before the saved indices are set, so a prop worn now but not recorded
        ' in the snapshot does not carry over.
        [Function].Call("CLEAR_ALL_CHAR_PROPS", p)
        For i As Short = 0 To 8
            [Function].Call("SET_CHAR_PROP_INDEX", p, i, prop(i).Value)
        Next
    End Sub


End Class
