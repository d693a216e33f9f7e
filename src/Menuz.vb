' Draws a single-column text menu and handles its keyboard navigation and text entry. Rows are
' kept in a private list, and index marks the selected row, which the update and input methods
' also target when no name is given. Tick draws the title, each row and a bar under the selected
' row on each call, but only after Show has set bMenuON. keydown moves the selection and briefly
' takes character control from the player, and main_tick must be called regularly to count that
' time down and give control back.
Imports GTA

Public Class Menuz

    Public bMenuON As Boolean = False
    Public index As Short = 0
    Private items As New List(Of TMenuItem)
    Private tmpItem As TMenuItem
    Public width_Coef As Double = 1
    Public height_Coef As Double = 1
    Public textColor As Color = Color.White
    Public textShadowColor As Color = Color.Black
    Public textBackColor As Color = Color.FromArgb(100, 0, 0, 0)
    Public lineHeight As Short = 25
    Public menuTitle As String = ""
    Public textureLeft As Short = 500
    Public textureTop As Short = 100
    Public textureWidth As Short = 200
    Public textureHeight As Short = 200
    Private timeResetControl As Double = 0
    Public player As Player

    Sub New(ByVal sTitle As String, ByVal TPlayer As Player)
        menuTitle = sTitle
        player = TPlayer
    End Sub
    Sub Show()
        bMenuON = True
    End Sub

    Sub Hide()
        bMenuON = False
    End Sub
    ''' <summary>
    ''' On screen a row shows sDescr followed by sDescrAdd, while sName is only used to find the row
    ''' later. A preview texture is loaded only when sImg names an existing file.
    ''' </summary>
    Sub addItem(ByVal sName As String, ByVal sDescr As String, ByVal sDescrAdd As String, Optional ByVal sImg As String = "")
        tmpItem = New TMenuItem(sDescr, sImg)
        tmpItem.name = sName
        tmpItem.descriptionAdd = sDescrAdd
        items.Add(tmpItem)
    End Sub
    ''' <summary>
    ''' An empty name removes the row at index. Only the first matching name is removed. Exit For
    ''' stops the For Each right after the list changes. An index left past the end moves to the
    ''' last row.
    ''' </summary>
    Sub remove(Optional ByVal sName As String = "")
        If sName <> "" Then
            For Each itm In items
                If itm.name = sName Then
                    items.Remove(itm)
                    Exit For
                End If
            Next
        Else
            items.RemoveAt(index)
        End If
        ' Removing the last remaining row sets index to -1, and Tick checks for that before
        ' drawing the selection bar.
        If index > items.Count - 1 Then index = items.Count - 1


    End Sub
    Function count()
        Return items.Count
    End Function
    ''' <summary>
    ''' An empty sName changes the selected row instead of searching by name, and a name that
    ''' matches no row changes nothing. updateAdditionalDescription below uses the same lookup.
    ''' </summary>
    Sub updateDescription(ByVal sName As String, ByVal sNewDescr As String)
        If sName <> "" Then
            For Each itm In items
                If itm.name = sName Then
                    itm.description = sNewDescr
                    Exit For
                End If
            Next
        Else
            items(index).description = sNewDescr
        End If
    End Sub

    Sub updateAdditionalDescription(ByVal sName As String, ByVal sNewDescr As String)
        If sName <> "" Then
            For Each itm In items
                If itm.name = sName Then
                    itm.descriptionAdd = sNewDescr
                    Exit For
                End If
            Next
        Else
            items(index).descriptionAdd = sNewDescr

        End If
    End Sub
    Sub Tick(ByVal e As GTA.Graphics)

        If Not bMenuON Then Exit Sub
        drawTextAuxEffect(e, menuTitle, 20, lineHeight)

        For Each itm In items
            ' With lineHeight 25 and both coefficients at 1, the title is drawn at y 25 and row i
            ' at y 65 + 25 * i, so row 2 sits at y 115.
            drawTextAuxEffect(e, itm.description + itm.descriptionAdd, 20, lineHeight + 40 + lineHeight * items.IndexOf(itm))
        Next
        If index > -1 Then
            e.DrawLine(20 * width_Coef, (lineHeight + 65) * height_Coef + lineHeight * index * height_Coef, 270 * width_Coef, (lineHeight + 65) * height_Coef + lineHeight * index * height_Coef, 3 * height_Coef, textShadowColor)
            e.DrawLine(20 * width_Coef, (lineHeight + 63) * height_Coef + lineHeight * index * height_Coef, 270 * width_Coef, (lineHeight + 63) * height_Coef + lineHeight * index * height_Coef, 3 * height_Coef, textColor)
            ' The preview moves down by lineHeight for each row, so it follows the selection. Any
            ' failure here, such as an index with no row, is caught and skips only the sprite.
            Try
                If items(index).bDrawTexture Then
                    e.DrawSprite(items(index).texturePreview, textureLeft * width_Coef, (lineHeight * index + textureTop) * height_Coef, textureWidth * height_Coef, textureHeight * height_Coef, 0)
                End If
            Catch
            End Try
        End If


    End Sub
    ''' <summary>
    ''' Returns True only for Enter while the menu is shown; other keys, and any key while the menu
    ''' is hidden, return False. Up and Down wrap around: with three rows, Up from row 0 goes to row
    ''' 2 and Down from row 2 goes to row 0.
    ''' </summary>
    Function keydown(ByVal key As Keys) As Boolean

        If Not bMenuON Then Exit Function

        If key = Keys.Up Then
            index -= 1
            ' Control is left alone while the character is getting into a vehicle, but the
            ' countdown restarts either way.
            If Not player.Character.isGettingIntoAVehicle Then player.CanControlCharacter = False
            timeResetControl = 100
        ElseIf key = Keys.Down Then
            index += 1
            If Not player.Character.isGettingIntoAVehicle Then player.CanControlCharacter = False
            timeResetControl = 100
        ElseIf key = Keys.Enter Then
            Return True
        End If

        If index > items.Count - 1 Then index = 0
        If index < 0 Then index = items.Count - 1

    End Function
    Private Class TMenuItem
        Public description As String
        Public descriptionAdd As String
        Public imgPreview As String
        Public texturePreview As Texture
        Public bDrawTexture As Boolean = False
        Public name As String
        Sub New(ByVal sDescr As String, ByVal sImg As String)
            description = sDescr
            imgPreview = sImg
            If IO.File.Exists(sImg) Then
                Try
                    texturePreview = New Texture(IO.File.ReadAllBytes(imgPreview))
                    bDrawTexture = True
                Catch
                End Try

            End If


        End Sub

    End Class
    ''' <summary>
    ''' Each line is drawn as a translucent rectangle, then the text in the shadow colour 2 pixels
    ''' down and to the right, then the same text in textColor on top, so the shadow only shows at
    ''' the edges.
    ''' </summary>
    Private Sub drawTextAuxEffect(ByVal e As GTA.Graphics, ByVal text As String, ByVal x As Double, ByVal y As Double)

        e.DrawRectangle((x + 148) * width_Coef, (y + 11) * height_Coef, 400 * width_Coef, 29 * height_Coef, textBackColor)
        e.DrawText(text, (x + 2) * width_Coef, (y + 2) * height_Coef, textShadowColor)
        e.DrawText(text, x * width_Coef, y * height_Coef, textColor)


    End Sub


    ''' <summary>
    ''' Appends the character a key types to text, or removes the last character for Back, leaving
    ''' empty text as it is. The character comes from the key's enum name in lower case: Keys.A
    ''' gives a, Keys.D5 gives 5 and Keys.NumPad3 gives 3, while Shift, Control and arrow keys add
    ''' nothing. With Shift held, letters become upper case, minus becomes an underscore and the
    ''' digits 1 to 5 and 7 to 0 become symbols, while 6 stays 6.
    ''' </summary>
    Private Sub getInputAux(ByVal key As Keys, ByRef text As String)
        Dim tmpChar As String


        If key = Keys.Back Then

            If text.Length > 0 Then
                text = text.Substring(0, text.Length - 1)

            End If
            Exit Sub
        End If
        tmpChar = key.ToString.ToLower

        Select Case key
            Case Keys.ShiftKey, Keys.RShiftKey, Keys.LShiftKey, Keys.ControlKey, Keys.RControlKey, Keys.LControlKey
                tmpChar = ""
                Exit Select
            Case Else
        End Select


        If tmpChar = "space" Then
            tmpChar = " "
        ElseIf tmpChar = "oemminus" Then
            tmpChar = "-"
        ElseIf tmpChar = "oemplus" Then
            tmpChar = "+"
        ElseIf tmpChar.Length = 2 AndAlso tmpChar.Substring(0, 1) = "d" Then
            tmpChar = tmpChar.Substring(1, 1)
        ElseIf tmpChar.Length = 7 AndAlso tmpChar.Substring(0, 6) = "numpad" Then
            tmpChar = tmpChar.Substring(6, 1)
        ElseIf tmpChar = "up" OrElse tmpChar = "down" OrElse tmpChar = "left" OrElse tmpChar = "right" Then
            tmpChar = ""
        End If

        If tmpChar <> "" Then
            If Game.isKeyPressed(Keys.ShiftKey) Then

                If tmpChar = "-" Then
                    tmpChar = "_"
                ElseIf key = Keys.D1 Then
                    tmpChar = "!"
                ElseIf key = Keys.D2 Then
                    tmpChar = "@"
                ElseIf key = Keys.D3 Then
                    tmpChar = "#"
                ElseIf key = Keys.D4 Then
                    tmpChar = "$"
                ElseIf key = Keys.D5 Then
                    tmpChar = "%"
                ElseIf key = Keys.D7 Then
                    tmpChar = "&"
                ElseIf key = Keys.D8 Then
                    tmpChar = "*"
                ElseIf key = Keys.D9 Then
                    tmpChar = "("
                ElseIf key = Keys.D0 Then
                    tmpChar = ")"

                Else
                    tmpChar = tmpChar.ToUpper

                End If

            End If
            text = text + tmpChar
        End If


    End Sub

    ''' <summary>
    ''' The key is first translated into a scratch string to see which character it would produce.
    ''' Only a numeric character, or Back, is then applied to the selected row's additional
    ''' description, which is returned either way.
    ''' </summary>
    Public Function getKeyInputNumeric(ByVal key As Keys)
        Dim tmp As String = ""
        getInputAux(key, tmp)
        If (IsNumeric(tmp)) OrElse key = Keys.Back Then
            getInputAux(key, items(index).descriptionAdd)
        End If

        Return items(index).descriptionAdd
    End Function

    ''' <summary>
    ''' Applies any key to the selected row's additional description without filtering and returns
    ''' the new text, so index must point at an existing row.
    ''' </summary>
    Public Function getKeyInput(ByVal key As Keys)
        getInputAux(key, items(index).descriptionAdd)
        Return items(index).descriptionAdd
    End Function
    Public Sub main_tick()

        ' keydown sets the countdown to 100, so control comes back on the tenth call after the
        ' last arrow key, and each new arrow press starts the count over.
        If timeResetControl > 0 Then
            timeResetControl -= 10
            If timeResetControl <= 0 Then
                player.CanControlCharacter = True
                player.CanControlCharacter = True
            End If

        End If
    End Sub
End Class
