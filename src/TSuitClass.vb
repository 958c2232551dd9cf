Imports System.Collections.Generic
Imports System.IO
Imports System.Windows.Forms
Imports GTA

''' <summary>
''' The suits, one INI file each, named suit_*.ini, in the script's folder.
''' </summary>
Public Class TSuitClass
    Public suits As New List(Of TSuit)

    ''' <summary>
    ''' Reads every suit_*.ini in folder, in the order of their names. A missing folder gives no
    ''' suits.
    ''' </summary>
    Public Sub New(folder As String)
        If Not Directory.Exists(folder) Then Exit Sub
        Dim files As String() = Directory.GetFiles(folder, "suit_*.ini")
        Array.Sort(files, StringComparer.OrdinalIgnoreCase)
        For Each f As String In files
            suits.Add(New TSuit(f))
        Next
    End Sub

    ''' <summary>
    ''' The first suit whose hotkey is key, or Nothing.
    ''' </summary>
    Public Function getSuitForHotkey(key As Keys) As TSuit
        If key = Keys.None Then Return Nothing
        For Each suit As TSuit In suits
            If suit.hotkey = key Then Return suit
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A suit: a clothing component (drawable and texture) for some of the ped's component ids
    ''' 0..11, read from its file:
    '''   [suit] name=…, hotkey=… (a Keys name; Ctrl + hotkey puts the suit on or off)
    '''   [components] drawable_&lt;id&gt;=…, texture_&lt;id&gt;=… (an id without a drawable is left alone)
    '''   [fx_color] color_r, color_g, color_b (read and written by TFlash)
    ''' </summary>
    Public Class TSuit
        Public fileName As String
        Public name As String
        Public hotkey As Keys
        Public user As Ped
        ' -1 = the suit does not change this component.
        Dim drawables(11) As Integer
        Dim textures(11) As Integer
        ' What the ped wore before the first suit; shared, so that a swap to another suit
        ' (equip without freshEquip) keeps it. outfitOwner is that ped until a full remove puts it
        ' back, so a suit left on him (at death) is not stored as his outfit when worn again.
        Shared wornDrawables(11) As Integer
        Shared wornTextures(11) As Integer
        Shared outfitOwner As Ped

        Public Sub New(fileName As String)
            Me.fileName = fileName
            Dim ini As New CustomIniFile(fileName)
            name = ini.settingsGetString("name", "suit", Path.GetFileNameWithoutExtension(fileName), False)
            If Not [Enum].TryParse(ini.settingsGetString("hotkey", "suit", "", False), True, hotkey) Then hotkey = Keys.None
            For id As Integer = 0 To 11
                drawables(id) = ini.settingsGetInt32("drawable_" & id, "components", -1, False)
                textures(id) = ini.settingsGetInt32("texture_" & id, "components", 0, False)
            Next
        End Sub

        ''' <summary>
        ''' Puts the suit's parts on ped. freshEquip: first store what the ped wears, to be put back
        ''' by removeSuitParts. onlyDropped: set only the parts the ped no longer wears. setUser:
        ''' the ped becomes the suit's user.
        ''' </summary>
        Public Sub equip(ped As Ped, onlyDropped As Boolean, freshEquip As Boolean, setUser As Boolean)
            If Not THelper.Exists(ped) Then Exit Sub
            If freshEquip AndAlso Not (THelper.Exists(outfitOwner) AndAlso outfitOwner.Handle = ped.Handle) Then
                For id As Integer = 0 To 11
                    wornDrawables(id) = getDrawable(ped, id)
                    wornTextures(id) = getTexture(ped, id)
                Next
                outfitOwner = ped
            End If
            For id As Integer = 0 To 11
                If drawables(id) >= 0 Then
                    If Not onlyDropped OrElse getDrawable(ped, id) <> drawables(id) OrElse getTexture(ped, id) <> textures(id) Then
                        setComponent(ped, id, drawables(id), textures(id))
                    End If
                End If
            Next
            If setUser Then user = ped
        End Sub

        ''' <summary>
        ''' With removeParts, puts back on the user what it wore in place of the suit's parts; with
        ''' fullRemove too, its whole stored outfit (every component id). Either way the suit has no
        ''' user afterwards.
        ''' </summary>
        Public Sub removeSuitParts(removeParts As Boolean, fullRemove As Boolean)
            If removeParts AndAlso THelper.Exists(user) Then
                For id As Integer = 0 To 11
                    If fullRemove OrElse drawables(id) >= 0 Then
                        setComponent(user, id, wornDrawables(id), wornTextures(id))
                    End If
                Next
                If fullRemove Then outfitOwner = Nothing
            End If
            user = Nothing
        End Sub

        ''' <summary>
        ''' Puts back on the user any part of the suit that the game took off.
        ''' </summary>
        Public Sub keepPartsVisible()
            If THelper.Exists(user) Then equip(user, True, False, False)
        End Sub

        Private Shared Function getDrawable(ped As Ped, id As Integer) As Integer
            Return Native.Function.Call(Of Integer)(Native.Hash.GET_PED_DRAWABLE_VARIATION, ped, id)
        End Function

        Private Shared Function getTexture(ped As Ped, id As Integer) As Integer
            Return Native.Function.Call(Of Integer)(Native.Hash.GET_PED_TEXTURE_VARIATION, ped, id)
        End Function

        Private Shared Sub setComponent(ped As Ped, id As Integer, drawable As Integer, texture As Integer)
            Native.Function.Call(Native.Hash.SET_PED_COMPONENT_VARIATION, ped, id, drawable, texture, 0)
        End Sub
    End Class
End Class
