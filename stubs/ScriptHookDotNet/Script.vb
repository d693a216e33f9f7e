'' Stand-in for the game's script host (namespace GTA): not the real host, not the game.
'' The script base class, its events, its ini settings and the screen's drawing calls.
Namespace GTA

    Public Delegate Sub ScriptCommandDelegate(ByVal sender As Script, ByVal Parameter As ObjectCollection)

    Public MustInherit Class Script
        Private ReadOnly commands As New Dictionary(Of String, ScriptCommandDelegate)(StringComparer.OrdinalIgnoreCase)
        Private settingsFile As SettingsFile

        Public Property Interval As Integer = 100
        Public Event Tick As EventHandler
        Public Event KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Public Event KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        Public Event PerFrameDrawing(ByVal sender As Object, ByVal e As GraphicsEventArgs)
        Public Event ConsoleCommand(ByVal sender As Object, ByVal e As ConsoleEventArgs)

        Public ReadOnly Property Player As Player
            Get
                Return Game.LocalPlayer
            End Get
        End Property

        '' The ini file beside the script's assembly, named after it.
        Public ReadOnly Property Settings As SettingsFile
            Get
                If settingsFile Is Nothing Then settingsFile = New SettingsFile(IO.Path.ChangeExtension(Me.GetType.Assembly.Location, ".ini"))
                Return settingsFile
            End Get
        End Property

        Public Sub BindScriptCommand(ByVal command As String, ByVal handler As ScriptCommandDelegate)
            commands(command) = handler
        End Sub

        Public Sub Wait(ByVal ms As Integer)
            ' This only advances the clock through World.Advance and returns. The real host pauses
            ' the script here while the game and the other scripts go on.
            World.Advance(ms)
        End Sub

        '' Nothing, a removed entity or a deleted blip does not exist; any other value does.
        Public Function Exists(ByVal value As Object) As Boolean
            If value Is Nothing Then Return False
            If TypeOf value Is Entity Then Return DirectCast(value, Entity).Exists
            If TypeOf value Is Blip Then Return DirectCast(value, Blip).Exists
            Return True
        End Function

        '' The host's part: each raises one of the events above.
        Public Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
        Public Sub RaiseKeyDown(ByVal key As Keys)
            RaiseEvent KeyDown(Me, New KeyEventArgs(key))
        End Sub
        Public Sub RaiseKeyUp(ByVal key As Keys)
            RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End Sub
        Public Sub RaisePerFrameDrawing()
            RaiseEvent PerFrameDrawing(Me, New GraphicsEventArgs(New Graphics()))
        End Sub
        Public Sub RaiseConsoleCommand(ByVal text As String)
            RaiseEvent ConsoleCommand(Me, New ConsoleEventArgs(text))
        End Sub
        '' Runs the handler bound to the command, if this script bound one.
        Public Sub SendScriptCommand(ByVal sender As Script, ByVal command As String, ByVal parameters As ObjectCollection)
            If commands.ContainsKey(command) Then commands(command)(sender, parameters)
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Property Key As Keys
        Public Sub New(ByVal k As Keys)
            Key = k
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
        Public ReadOnly Property Command As String
        Public Sub New(ByVal text As String)
            Command = text
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Property Graphics As Graphics
        Public Sub New(ByVal g As Graphics)
            Graphics = g
        End Sub
    End Class

    Public Class ObjectCollection
        Inherits List(Of Object)
    End Class

    '' Prints each drawing call on one line.
    Public Class Graphics
        Private Shared Function F(ByVal ParamArray values() As Single) As String
            Return String.Join(" ", values.Select(Function(v) v.ToString("0.##", CultureInfo.InvariantCulture)))
        End Function
        Private Shared Function C(ByVal col As Color) As String
            Return String.Format("argb({0},{1},{2},{3})", col.A, col.R, col.G, col.B)
        End Function

        Public Sub DrawText(ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal color As Color)
            World.Say("draw text """ & text & """ at " & F(x, y) & " " & C(color))
        End Sub

        Public Sub DrawRectangle(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal color As Color)
            World.Say("draw rectangle at " & F(x, y) & " size " & F(width, height) & " " & C(color))
        End Sub

        Public Sub DrawLine(ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal width As Single, ByVal color As Color)
            World.Say("draw line from " & F(x1, y1) & " to " & F(x2, y2) & " width " & F(width) & " " & C(color))
        End Sub

        Public Sub DrawSprite(ByVal texture As Texture, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal rotation As Single)
            World.Say("draw sprite " & texture.ToString & " at " & F(x, y) & " size " & F(width, height) & " rotation " & F(rotation))
        End Sub
    End Class

    Public Class Texture
        Private ReadOnly size As Integer
        Public Sub New(ByVal data As Byte())
            size = data.Length
        End Sub
        Public Overrides Function ToString() As String
            Return "texture(" & size & " bytes)"
        End Function
    End Class

    '' An ini file: [category] lines, then key=value lines. Names are matched without regard
    '' to case.
    Public Class SettingsFile
        Private ReadOnly path As String
        Private ReadOnly values As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal filePath As String)
            path = filePath
            If Not IO.File.Exists(path) Then Return
            Dim category As String = ""
            For Each raw As String In IO.File.ReadAllLines(path)
                Dim line As String = raw.Trim
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    category = line.Substring(1, line.Length - 2).Trim
                ElseIf line.Contains("=") Then
                    Dim i As Integer = line.IndexOf("="c)
                    SetValue(line.Substring(0, i).Trim, category, line.Substring(i + 1).Trim)
                End If
            Next
        End Sub

        Public Function GetValueString(ByVal name As String, ByVal category As String, ByVal defaultValue As String) As String
            If values.ContainsKey(category) AndAlso values(category).ContainsKey(name) Then Return values(category)(name)
            Return defaultValue
        End Function

        Public Sub SetValue(ByVal name As String, ByVal category As String, ByVal value As Object)
            If Not values.ContainsKey(category) Then values(category) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            values(category)(name) = Convert.ToString(value, CultureInfo.InvariantCulture)
        End Sub

        Public Sub Save()
            Dim text As New Text.StringBuilder
            For Each cat In values
                text.AppendLine("[" & cat.Key & "]")
                For Each kv In cat.Value
                    text.AppendLine(kv.Key & "=" & kv.Value)
                Next
            Next
            IO.File.WriteAllText(path, text.ToString)
        End Sub
    End Class

End Namespace
