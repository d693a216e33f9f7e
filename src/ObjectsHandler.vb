' Creates world objects, vehicles and peds and parks them out of sight by attaching them,
' invisible, to one hidden anchor object, while keeping a list of what is parked. createObjects
' makes that anchor and must succeed before any hide call, because each hide method attaches to
' attachMaster. The hide methods add the entity to its list; the release methods detach it, set
' collision and visibility as asked, unfreeze it and remove it from the list.
Imports GTA
Imports GTA.Native

Public Class ObjectsHandler
    Public attachMaster As GTA.Object = Nothing
    Public objects As New List(Of GTA.Object)
    Public peds As New List(Of Ped)
    Public vehicles As New List(Of Vehicle)

    ''' <summary>
    ''' Creates the anchor only if none exists, so repeat calls reuse it. Any error during creation
    ''' is swallowed, and the result tells whether an anchor is available.
    ''' </summary>
    Function createObjects() As Boolean
        Try
            If attachMaster Is Nothing Then attachMaster = createObject("cj_dart_1", Vector3.Zero.Around(1000))
            If attachMaster IsNot Nothing Then
                attachMaster.FreezePosition = True
                attachMaster.Collision = False
                attachMaster.Visible = False
            End If

        Catch
        End Try
        Return attachMaster IsNot Nothing
    End Function

    Function createObject(ByVal modelName As String, ByVal position As Vector3) As GTA.Object
        Return World.CreateObject(modelName, position)
    End Function

    Sub releaseObject(ByVal o As GTA.Object, ByVal bCollision As Boolean, ByVal bVisible As Boolean)
        o.Detach()
        o.Collision = bCollision
        o.Visible = bVisible
        o.FreezePosition = False
        If objects.Contains(o) Then objects.Remove(o)


    End Sub


    Sub hideObject(ByVal o As GTA.Object)
        [Function].Call("DETACH_OBJECT", o)
        [Function].Call("ATTACH_OBJECT_TO_OBJECT", o, attachMaster, False, 0, 0, 0, 0, 0, 0)
        o.Visible = False
        ' The Contains checks keep each entity in its list at most once, even when it is hidden
        ' repeatedly, and let a release call ignore entities that were never hidden.
        If Not objects.Contains(o) Then objects.Add(o)

    End Sub


    Function createVehicle(ByVal modelName As String, ByVal position As Vector3) As Vehicle
        ' An empty model name falls back to the overload that takes only a position; createPed
        ' handles an empty name the same way.
        If modelName <> "" Then
            Return World.CreateVehicle(modelName, position)
        Else
            Return World.CreateVehicle(position)
        End If
    End Function

    Sub releaseVehicle(ByVal v As Vehicle, ByVal bCollision As Boolean, ByVal bVisible As Boolean)
        [Function].Call("DETACH_CAR", v)
        [Function].Call("SET_CAR_COLLISION", v, bCollision)
        v.Visible = bVisible
        v.FreezePosition = False
        If vehicles.Contains(v) Then vehicles.Remove(v)


    End Sub

    Sub hideVehicle(ByVal v As Vehicle)
        [Function].Call("DETACH_CAR", v)
        [Function].Call("ATTACH_CAR_TO_OBJECT", v, attachMaster, False, 0, 0, 0, 0, 0, 0)
        v.Visible = False
        If Not vehicles.Contains(v) Then vehicles.Add(v)
    End Sub


    Function createPed(ByVal modelName As String, ByVal position As Vector3) As Ped
        If modelName <> "" Then
            Return World.CreatePed(modelName, position)
        Else
            Return World.CreatePed(position)
        End If
    End Function

    Sub releasePed(ByVal p As Ped, ByVal bCollision As Boolean, ByVal bVisible As Boolean)
        p.Detach()
        [Function].Call("SET_CHAR_COLLISION", p, bCollision)
        p.Visible = bVisible
        p.FreezePosition = False
        If peds.Contains(p) Then peds.Remove(p)
    End Sub


    Sub hidePed(ByVal p As Ped)
        p.Detach()
        [Function].Call("ATTACH_PED_TO_OBJECT", p, attachMaster, False, 0, 0, 0, 0, 0, False, False)
        p.Visible = False
        If Not peds.Contains(p) Then peds.Add(p)
    End Sub


End Class
