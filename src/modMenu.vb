Option Explicit On

''' <summary>
''' Popup menus by handle, on Windows Forms: a handle names a ContextMenuStrip, and every item
''' added gets an ID of its own, which hPopUpMenu_Show hands back when the item is chosen.
''' </summary>
Module modMenu

    Friend hMenu_Menus As New Dictionary(Of Integer, ContextMenuStrip)
    Private hMenu_LastHandle As Integer = 0
    Private hMenu_LastItemID As Integer = 0

    Public Function hMenu_Create(ByVal isPopupMenu As Boolean) As Integer
        hMenu_LastHandle = hMenu_LastHandle + 1
        hMenu_Menus.Add(hMenu_LastHandle, New ContextMenuStrip())
        Return hMenu_LastHandle
    End Function

    ''' <summary>
    ''' Adds an item, or a separator for "-", and returns the new item's ID in itemID.
    ''' </summary>
    Public Function hMenu_AddMenuItem(ByVal hMenu As Integer, ByVal itemCaption As String, ByRef itemID As Integer, ByVal insertBeforeID As Integer) As Boolean
        Dim newItem As ToolStripItem

        If itemCaption = "-" Then
            newItem = New ToolStripSeparator()
        Else
            hMenu_LastItemID = hMenu_LastItemID + 1
            itemID = hMenu_LastItemID
            newItem = New ToolStripMenuItem(itemCaption)
            newItem.Tag = itemID
        End If
        hMenu_Menus(hMenu).Items.Add(newItem)
        Return True
    End Function

    Public Function hMenu_ModifyMenuItem_ByID(ByVal hMenu As Integer, ByVal itemID As Integer, ByVal itemDisabled As Boolean, ByVal itemGrayed As Boolean, ByVal itemChecked As Boolean, ByVal itemBold As Boolean, ByVal itemHidden As Boolean) As Boolean
        For Each menuItem As ToolStripItem In hMenu_Menus(hMenu).Items
            If TypeOf menuItem Is ToolStripMenuItem AndAlso CInt(menuItem.Tag) = itemID Then
                menuItem.Enabled = Not (itemDisabled Or itemGrayed)
                CType(menuItem, ToolStripMenuItem).Checked = itemChecked
                If itemBold Then menuItem.Font = New Font(menuItem.Font, FontStyle.Bold)
                menuItem.Visible = Not itemHidden
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Shows the menu at screen point posX, posY (-1, -1: at the mouse) and returns when the user
    ''' has chosen an item or dismissed the menu. selectedID is the chosen item's ID, or 0.
    ''' </summary>
    Public Function hPopUpMenu_Show(ByVal ownerHandle As Integer, ByVal hMenu As Integer, ByRef selectedID As Integer, ByVal menuTitle As String, ByVal posX As Integer, ByVal posY As Integer) As Boolean
        Dim theMenu As ContextMenuStrip = hMenu_Menus(hMenu)
        Dim chosenID As Integer = 0
        Dim isClosed As Boolean = False
        Dim clickHandler As EventHandler = Sub(sender As Object, e As EventArgs) chosenID = CInt(CType(sender, ToolStripItem).Tag)

        For Each menuItem As ToolStripItem In theMenu.Items
            If TypeOf menuItem Is ToolStripMenuItem Then AddHandler menuItem.Click, clickHandler
        Next
        If menuTitle <> "" Then theMenu.Items.Insert(0, New ToolStripLabel(menuTitle))
        AddHandler theMenu.Closed, Sub(sender As Object, e As ToolStripDropDownClosedEventArgs) isClosed = True

        Dim ownerControl As Control = Control.FromHandle(New IntPtr(ownerHandle))
        Dim screenPoint As Point = Cursor.Position
        If posX <> -1 Or posY <> -1 Then screenPoint = New Point(posX, posY)
        theMenu.Show(ownerControl, ownerControl.PointToClient(screenPoint))
        Do While Not isClosed
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Loop
        Application.DoEvents()

        selectedID = chosenID
        Return chosenID <> 0
    End Function

    Public Function hMenu_Destroy(ByVal hMenu As Integer) As Boolean
        hMenu_Menus(hMenu).Dispose()
        Return hMenu_Menus.Remove(hMenu)
    End Function

End Module
