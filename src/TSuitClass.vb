Imports GTA
Imports GTA.Native

''' <summary>
''' The suits: one file per suit in the suits folder of the script's folder
''' (.\scripts\superman files\suits\*.ini). A suit file holds
'''   [suit]    name, model (a ped model name; empty = no model of its own and no spawn menu),
'''             hotkey (a Keys name, e.g. F9; empty = none),
'''             parts (ped component variations "component,drawable,texture", separated by ;)
'''   [general] the suit's own settings, read by loadCustomCFG (eye_offset_x/y/z).
''' </summary>
Public Class TSuitClass
    Public Shared suitList As New List(Of TSuit)

    ''' <summary>
    ''' Loads every suit file of sFolder's suits folder into suitList (in file name order), in place
    ''' of the suits loaded before.
    ''' </summary>
    Public Sub New(Optional ByVal sFolder As String = ".\scripts\superman files\")
        suitList.Clear()
        Dim sDir As String = (sFolder & "suits\").Replace("\"c, IO.Path.DirectorySeparatorChar)
        If Not IO.Directory.Exists(sDir) Then Exit Sub
        Dim files() As String = IO.Directory.GetFiles(sDir, "*.ini")
        Array.Sort(files, StringComparer.OrdinalIgnoreCase)
        For Each sFile As String In files
            suitList.Add(New TSuit(sFile))
        Next
    End Sub

    ''' <summary>
    ''' The first suit whose hotkey is kKey, or Nothing.
    ''' </summary>
    Public Function getSuitForHotkey(ByVal kKey As Keys) As TSuit
        If kKey = Keys.None Then Return Nothing
        For Each tSuit As TSuit In suitList
            If tSuit.kHotkey = kKey Then Return tSuit
        Next
        Return Nothing
    End Function

    Public Class TSuit
        Public Enum TConfigType
            tpFloat
        End Enum

        Public sFile As String
        Public sName As String
        Public sModel As String
        Public mModel As Model = Nothing
        Public kHotkey As Keys = Keys.None
        ' Each part is {component, drawable, texture}.
        Public listParts As New List(Of Integer())

        ' What equip(..., bRemember = True) found on the ped ({component, drawable, texture} for the
        ' components 0 to 11), given back by removeSuitParts.
        Private mPrevModel As Model = Nothing
        Private listPrevParts As New List(Of Integer())

        Public Sub New(ByVal sSuitFile As String)
            sFile = sSuitFile
            Dim ini As New CustomIniFile(sFile)
            sName = ini.settingsGetString("suit", "name", IO.Path.GetFileNameWithoutExtension(sFile), False)
            sModel = ini.settingsGetString("suit", "model", "", False)
            If sModel <> "" Then mModel = New Model(sModel)
            [Enum].TryParse(ini.settingsGetString("suit", "hotkey", "", False), True, kHotkey)
            For Each sPart As String In ini.settingsGetString("suit", "parts", "", False).Split(";"c)
                Dim v() As String = sPart.Split(","c)
                If v.Length = 3 Then listParts.Add(New Integer() {CInt(v(0).Trim()), CInt(v(1).Trim()), CInt(v(2).Trim())})
            Next
        End Sub

        ''' <summary>
        ''' Reads a setting of the suit's own file; dDefault when it is missing.
        ''' </summary>
        Public Function loadCustomCFG(ByVal sKey As String, ByVal sSection As String, ByVal dDefault As Double, ByVal tType As TConfigType) As Double
            Dim sValue As String = New CustomIniFile(sFile).settingsGetString(sSection, sKey, "", False)
            If sValue = "" Then Return dDefault
            Return Double.Parse(sValue, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Puts the suit on p. bPartsOnly keeps p's model. bPlayer: p is the player's ped, whose model
        ''' becomes the suit's model (SET_PLAYER_MODEL); other peds are created with mModel already.
        ''' bRemember keeps p's model and its 12 components as they were, for removeSuitParts.
        ''' </summary>
        Public Sub equip(ByVal p As Ped, ByVal bPartsOnly As Boolean, ByVal bPlayer As Boolean, ByVal bRemember As Boolean)
            If bRemember Then
                mPrevModel = p.Model
                listPrevParts.Clear()
                For i As Integer = 0 To 11
                    listPrevParts.Add(New Integer() {i, [Function].Call(Of Integer)(Hash.GET_PED_DRAWABLE_VARIATION, p, i), [Function].Call(Of Integer)(Hash.GET_PED_TEXTURE_VARIATION, p, i)})
                Next
            End If
            If Not bPartsOnly AndAlso bPlayer AndAlso mModel IsNot Nothing Then
                mModel.Request()
                Script.Wait(10)
                [Function].Call(Hash.SET_PLAYER_MODEL, Game.Player, mModel.Hash)
                p = Game.Player.Character
                [Function].Call(Hash.SET_PED_DEFAULT_COMPONENT_VARIATION, p)
            End If
            setParts(p, listParts)
        End Sub

        ''' <summary>
        ''' Takes the suit off the player: bRestoreModel gives the player back the model that
        ''' equip remembered, bRestoreParts gives back the remembered components.
        ''' </summary>
        Public Sub removeSuitParts(ByVal bRestoreModel As Boolean, ByVal bRestoreParts As Boolean)
            If bRestoreModel AndAlso mPrevModel IsNot Nothing Then
                mPrevModel.Request()
                Script.Wait(10)
                [Function].Call(Hash.SET_PLAYER_MODEL, Game.Player, mPrevModel.Hash)
                [Function].Call(Hash.SET_PED_DEFAULT_COMPONENT_VARIATION, Game.Player.Character)
                mPrevModel = Nothing
            End If
            If bRestoreParts Then setParts(Game.Player.Character, listPrevParts)
            listPrevParts.Clear()
        End Sub

        Private Sub setParts(ByVal p As Ped, ByVal parts As List(Of Integer()))
            For Each part As Integer() In parts
                [Function].Call(Hash.SET_PED_COMPONENT_VARIATION, p, part(0), part(1), part(2), 0)
            Next
        End Sub
    End Class
End Class
