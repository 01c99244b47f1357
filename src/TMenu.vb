Imports GTA
Imports GTA.Native

''' <summary>
''' A list menu drawn at the top left of the screen while it is on: the title, then one line per
''' item, the selected one marked with "> ", and an item's value after its text where it has one
''' (a Boolean shows as On/Off). Up and Down move the selection (wrapping around), Return selects.
''' Selecting an item named "close" also closes the menu.
''' </summary>
Public Class TMenu
    Public Enum menuResult
        none
        moved
        selectItem
    End Enum

    Public Class TMenuItem
        Public name As String
        Public text As String
        Public obj As Object
        Public value As Object
    End Class

    Public sTitle As String
    Public listItems As New List(Of TMenuItem)
    Public iSelected As Integer = 0
    Public bMenuOn As Boolean = False
    ' No item takes text input, so this stays False.
    Public userInputInProgress As Boolean = False

    Public Sub New(ByVal title As String)
        sTitle = title
    End Sub

    ''' <summary>
    ''' Adds an item: name identifies it, text is shown, obj is carried (e.g. a suit), value is shown
    ''' after the text when it is not Nothing.
    ''' </summary>
    Public Sub addItem(ByVal name As String, ByVal text As String, Optional ByVal obj As Object = Nothing, Optional ByVal value As Object = Nothing)
        listItems.Add(New TMenuItem With {.name = name, .text = text, .obj = obj, .value = value})
    End Sub

    Public ReadOnly Property selectedItem As TMenuItem
        Get
            If listItems.Count = 0 Then Return Nothing
            Return listItems(iSelected)
        End Get
    End Property

    ''' <summary>
    ''' A menu that was off opens with its first item selected.
    ''' </summary>
    Public Sub showMenu()
        If Not bMenuOn Then iSelected = 0
        bMenuOn = True
    End Sub

    Public Sub closeMenu()
        bMenuOn = False
    End Sub

    Public Function keyDown(ByVal kKey As Keys) As menuResult
        If Not bMenuOn OrElse listItems.Count = 0 Then Return menuResult.none
        If kKey = Keys.Up Then
            iSelected = (iSelected + listItems.Count - 1) Mod listItems.Count
            Return menuResult.moved
        ElseIf kKey = Keys.Down Then
            iSelected = (iSelected + 1) Mod listItems.Count
            Return menuResult.moved
        ElseIf kKey = Keys.Return Then
            If selectedItem.name = "close" Then closeMenu()
            Return menuResult.selectItem
        End If
        Return menuResult.none
    End Function

    ''' <summary>
    ''' Runs every frame; draws the menu while it is on.
    ''' </summary>
    Public Sub menuTick()
        If Not bMenuOn Then Exit Sub
        Const fX As Single = 0.02F, fY As Single = 0.1F, fLine As Single = 0.03F, fWidth As Single = 0.25F
        Dim fHeight As Single = (listItems.Count + 1) * fLine + 0.01F
        [Function].Call(Hash.DRAW_RECT, fX - 0.005F + fWidth / 2, fY + fHeight / 2, fWidth, fHeight, 0, 0, 0, 180, False)
        drawLine(sTitle, fX, fY, 100, 180, 255)
        For i As Integer = 0 To listItems.Count - 1
            Dim item As TMenuItem = listItems(i)
            Dim sLine As String = If(i = iSelected, "> ", "  ") & item.text
            If item.value IsNot Nothing Then
                If TypeOf item.value Is Boolean Then
                    sLine &= ": " & If(CBool(item.value), "On", "Off")
                Else
                    sLine &= ": " & item.value.ToString()
                End If
            End If
            If i = iSelected Then
                drawLine(sLine, fX, fY + (i + 1) * fLine, 255, 220, 0)
            Else
                drawLine(sLine, fX, fY + (i + 1) * fLine, 255, 255, 255)
            End If
        Next
    End Sub

    Private Sub drawLine(ByVal sText As String, ByVal x As Single, ByVal y As Single, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
        [Function].Call(Hash.SET_TEXT_FONT, 0)
        [Function].Call(Hash.SET_TEXT_SCALE, 0.35F, 0.35F)
        [Function].Call(Hash.SET_TEXT_COLOUR, r, g, b, 255)
        [Function].Call(Hash.BEGIN_TEXT_COMMAND_DISPLAY_TEXT, "STRING")
        [Function].Call(Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME, sText)
        [Function].Call(Hash.END_TEXT_COMMAND_DISPLAY_TEXT, x, y, 0)
    End Sub
End Class
