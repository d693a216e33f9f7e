Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'' Drives the built script as a player does: through the host example's typed commands.
Public Module Session
    Public ReadOnly IniPath As String = Path.ChangeExtension(GetType(Batmobile).Assembly.Location, ".ini")

    '' A new world and a new Batmobile script, with the given ini file or none.
    Public Function Start(Optional ByVal ini As String = Nothing) As String
        File.Delete(IniPath)
        If ini IsNot Nothing Then File.WriteAllText(IniPath, ini)
        DirectCast(GetType(Batmobile).GetField("smokePlacesList", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), IList).Clear()
        Batmobile.msg("", 0)
        Return Run("")
    End Function

    Public Function Run(ByVal ParamArray commands() As String) As String
        If commands.Length = 1 AndAlso commands(0) = "" Then Return Capture(Sub() Host.Load(GetType(Batmobile).Assembly.Location))
        Return Capture(Sub()
                           For Each c As String In commands
                               Host.Execute(c)
                           Next
                       End Sub)
    End Function

    '' What the world prints while the action runs.
    Public Function Capture(ByVal action As Action) As String
        Dim old As TextWriter = Console.Out
        Dim text As New StringWriter
        Console.SetOut(text)
        Try
            action()
        Finally
            Console.SetOut(old)
        End Try
        Return text.ToString
    End Function

    '' The points printed after the given words, as in "explosion Rocket at (1, 2, 3)".
    Public Function Points(ByVal output As String, ByVal words As String) As List(Of Vector3)
        Dim found As New List(Of Vector3)
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(output, Text.RegularExpressions.Regex.Escape(words) & " \((-?[\d.]+), (-?[\d.]+), (-?[\d.]+)\)")
            found.Add(New Vector3(CSng(Val(m.Groups(1).Value)), CSng(Val(m.Groups(2).Value)), CSng(Val(m.Groups(3).Value))))
        Next
        Return found
    End Function

    Public Function Count(ByVal output As String, ByVal words As String) As Integer
        Return (output.Length - output.Replace(words, "").Length) \ words.Length
    End Function

    Public Function Character() As Ped
        Return Game.LocalPlayer.Character
    End Function

    Public Function Cars(Optional ByVal model As String = "INFERNUS") As Vehicle()
        Return World.All.OfType(Of Vehicle).Where(Function(v) v.Model.ToString = model).ToArray
    End Function

    Public Function Objects(ByVal model As String) As GTA.Object()
        Return World.All.OfType(Of GTA.Object).Where(Function(o) o.Model.ToString = model).ToArray
    End Function

    Public Function Spot(ByVal v As Vector3) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2}", v.X, v.Y, v.Z)
    End Function

    '' Calls the Batmobile on foot, walks to it once it is placed and lets it arrive.
    Public Function CallAndMeet() As Vehicle
        Run("key B", "tick 2")
        Dim car As Vehicle = Cars().Single
        Run("goto " & Spot(car.Position + New Vector3(5, 0, 0)), "tick 2")
        Return car
    End Function

    '' The start of the jobs done in the Batmobile: it is called, met and entered.
    Public Function InBatmobile() As Vehicle
        Dim car As Vehicle = CallAndMeet()
        Run("enter", "tick 41")
        Return car
    End Function
End Module
