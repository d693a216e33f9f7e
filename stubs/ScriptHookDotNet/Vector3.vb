'' Stand-in for the game's script host (namespace GTA): not the real host, not the game.
'' Vector3 and Helper. Headings are in degrees; heading 0 looks along +Y (north) and grows
'' towards -X (west). Rotation X is the pitch, Y the roll and Z the heading.
Namespace GTA

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As Vector3 = New Vector3(0, 0, 0)
        Public Shared ReadOnly Property WorldUp As Vector3 = New Vector3(0, 0, 1)
        Public Shared ReadOnly Property WorldDown As Vector3 = New Vector3(0, 0, -1)
        Public Shared ReadOnly Property WorldNorth As Vector3 = New Vector3(0, 1, 0)
        Public Shared ReadOnly Property RelativeRight As Vector3 = New Vector3(1, 0, 0)
        Public Shared ReadOnly Property RelativeLeft As Vector3 = New Vector3(-1, 0, 0)
        Public Shared ReadOnly Property RelativeBack As Vector3 = New Vector3(0, -1, 0)
        Public Shared ReadOnly Property RelativeTop As Vector3 = New Vector3(0, 0, 1)
        Public Shared ReadOnly Property RelativeBottom As Vector3 = New Vector3(0, 0, -1)

        Public Function Length() As Single
            Return CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function

        Public Function DistanceTo(ByVal v As Vector3) As Single
            Return (v - Me).Length
        End Function

        Public Shared Function Normalize(ByVal v As Vector3) As Vector3
            Dim l As Single = v.Length
            If l = 0 Then Return Zero
            Return v * (1 / l)
        End Function

        '' A point at the given distance in a random direction on the same height.
        Public Function Around(ByVal distance As Single) As Vector3
            Dim a As Double = World.Random.NextDouble * 2 * Math.PI
            Return Me + New Vector3(CSng(Math.Cos(a) * distance), CSng(Math.Sin(a) * distance), 0)
        End Function

        '' The flat world's ground is at Z 0.
        Public Function ToGround() As Vector3
            Return New Vector3(X, Y, 0)
        End Function

        Public Shared Operator +(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(ByVal a As Vector3, ByVal f As Single) As Vector3
            Return New Vector3(a.X * f, a.Y * f, a.Z * f)
        End Operator
        Public Shared Operator =(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", X, Y, Z)
        End Function
    End Structure

    Public NotInheritable Class Helper
        Private Sub New()
        End Sub

        Public Shared Function DegreeToRadian(ByVal degree As Double) As Single
            Return CSng(degree * Math.PI / 180)
        End Function

        '' The rotation (pitch, roll, heading in degrees) that looks along dir.
        Public Shared Function DirectionToRotation(ByVal dir As Vector3, ByVal roll As Single) As Vector3
            dir = Vector3.Normalize(dir)
            Dim pitch As Double = Math.Asin(Math.Max(-1, Math.Min(1, dir.Z))) * 180 / Math.PI
            Dim heading As Double = Math.Atan2(-dir.X, dir.Y) * 180 / Math.PI
            Return New Vector3(CSng(pitch), roll, CSng(heading))
        End Function

        '' The unit direction that a rotation looks along.
        Public Shared Function RotationToDirection(ByVal rotation As Vector3) As Vector3
            Dim p As Double = DegreeToRadian(rotation.X)
            Dim h As Double = DegreeToRadian(rotation.Z)
            Return New Vector3(CSng(-Math.Sin(h) * Math.Cos(p)), CSng(Math.Cos(h) * Math.Cos(p)), CSng(Math.Sin(p)))
        End Function

        '' Turns an offset in an entity's own axes (X right, Y forward, Z up) into world axes.
        Friend Shared Function Rotate(ByVal offset As Vector3, ByVal rotation As Vector3) As Vector3
            Dim r As Double = DegreeToRadian(rotation.Y), p As Double = DegreeToRadian(rotation.X), h As Double = DegreeToRadian(rotation.Z)
            Dim x1 As Double = offset.X * Math.Cos(r) + offset.Z * Math.Sin(r)
            Dim z1 As Double = -offset.X * Math.Sin(r) + offset.Z * Math.Cos(r)
            Dim y2 As Double = offset.Y * Math.Cos(p) - z1 * Math.Sin(p)
            Dim z2 As Double = offset.Y * Math.Sin(p) + z1 * Math.Cos(p)
            Return New Vector3(CSng(x1 * Math.Cos(h) - y2 * Math.Sin(h)), CSng(x1 * Math.Sin(h) + y2 * Math.Cos(h)), CSng(z2))
        End Function
    End Class

End Namespace
