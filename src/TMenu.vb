Imports System.Collections.Generic
Imports System.Globalization
Imports System.Windows.Forms
Imports GTA

''' <summary>
''' An in-game menu: a title and a list of items, drawn each frame while it is open, moved with
''' the up and down keys and chosen with Enter.
''' </summary>
Public Class TMenu
    Public Enum menuResult
        none = 0
        selectItem = 1
    End Enum

    Public Class TMenuItem
        Public name As String
        Public caption As String
        Public value As String
        Public obj As Object
    End Class

    Dim title As String
    ' Keys.None: the menu has no key of its own and is opened by code only.
    Dim openKey As Keys
    Public itens As New List(Of TMenuItem)
    Public index As Integer = 0
    Public bMenuOn As Boolean = False
    Public drawOffset_X As Double = 0.1
    Public drawOffset_Y As Double = 0.1
    Dim bUserInput As Boolean = False

    Const lineHeight As Double = 0.035

    Public Sub New(title As String, openKey As Keys)
        Me.title = title
        Me.openKey = openKey
    End Sub

    Public Sub addItem(name As String, caption As String, value As String, Optional obj As Object = Nothing)
        Dim item As New TMenuItem
        item.name = name
        item.caption = caption
        item.value = value
        item.obj = obj
        itens.Add(item)
    End Sub

    Public Sub showMenu()
        bMenuOn = True
    End Sub

    Public Sub closeMenu()
        bMenuOn = False
    End Sub

    ''' <summary>
    ''' Draws the open menu: the title, then one line per item with its value; the selected item
    ''' is marked with "> ".
    ''' </summary>
    Public Sub menuTick()
        If Not bMenuOn Then Exit Sub
        THelper.drawTextWithRect(title, drawOffset_X, drawOffset_Y, 1.0)
        For i As Integer = 0 To itens.Count - 1
            Dim text As String = itens(i).caption
            If itens(i).value <> "" Then text &= ": " & itens(i).value
            If i = index Then text = "> " & text
            THelper.drawTextWithRect(text, drawOffset_X, drawOffset_Y + (i + 1) * lineHeight, 0.9)
        Next
    End Sub

    ''' <summary>
    ''' The open key toggles the menu. While it is open, Up and Down move the selection and Enter
    ''' selects the item (the item "close" also closes the menu). Other keys, and every key but the
    ''' open key while it is closed, give none.
    ''' </summary>
    Public Function keyDown(key As Keys) As menuResult
        If key = Keys.None Then Return menuResult.none
        If key = openKey Then
            bMenuOn = Not bMenuOn
            Return menuResult.none
        End If
        If Not bMenuOn Then Return menuResult.none
        If key = Keys.Up Then
            index = System.Math.Max(0, index - 1)
        ElseIf key = Keys.Down Then
            index = System.Math.Min(itens.Count - 1, index + 1)
        ElseIf key = Keys.Enter AndAlso selectedItem() IsNot Nothing Then
            If selectedItem().name = "close" Then closeMenu()
            Return menuResult.selectItem
        End If
        Return menuResult.none
    End Function

    ''' <summary>
    ''' The item at index, or Nothing when index is outside the list.
    ''' </summary>
    Public Function selectedItem() As TMenuItem
        If index < 0 OrElse index >= itens.Count Then Return Nothing
        Return itens(index)
    End Function

    ''' <summary>
    ''' The first item with this name, or Nothing.
    ''' </summary>
    Public Function findItem(name As String) As TMenuItem
        For Each item As TMenuItem In itens
            If item.name = name Then Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' True while the on-screen keyboard of getUserInp_Integer is open.
    ''' </summary>
    Public Function userInputInProgress() As Boolean
        Return bUserInput
    End Function

    ''' <summary>
    ''' Shows title as a subtitle and asks for a whole number on the game's on-screen keyboard,
    ''' starting with defaultText. A cancelled, empty or non-numeric answer gives current.
    ''' </summary>
    Public Function getUserInp_Integer(current As Integer, title As String, defaultText As String, maxLength As Integer) As Integer
        bUserInput = True
        Try
            UI.ShowSubtitle(title)
            Dim answer As String = Game.GetUserInput(defaultText, maxLength)
            Dim result As Integer
            If answer IsNot Nothing AndAlso Integer.TryParse(answer.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then
                Return result
            End If
            Return current
        Finally
            bUserInput = False
        End Try
    End Function
End Class
