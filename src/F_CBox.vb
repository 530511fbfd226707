Imports Bricscad.ApplicationServices

''' <summary>
''' The plug-in's window: the modules by group in a tree, the description and settings of the selected
''' one, and a right-click menu that runs it on the active drawing.
''' </summary>
Public Class F_CBox
    Inherits Form

    ''' <summary>
    ''' HideSelection False keeps the selected module highlighted while the focus is in the settings
    ''' grid.
    ''' </summary>
    Private WithEvents TV_Modules As New TreeView With {.Dock = DockStyle.Left, .Width = 280, .ShowNodeToolTips = True, .HideSelection = False}
    Private TB_Description As New TextBox With {.Dock = DockStyle.Top, .Height = 120, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
    Private PG_Settings As New PropertyGrid With {.Dock = DockStyle.Fill}
    Private WithEvents CM_Modules As New ContextMenuStrip
    Private WithEvents CMD_Execute As New ToolStripMenuItem

    Public Sub New(ByVal Modules As List(Of CBoxBase))
        Text = "CBox"
        Size = New Size(900, 560)
        StartPosition = FormStartPosition.CenterScreen
        For Each pModule As CBoxBase In Modules
            ' TreeNodeCollection looks nodes up by key without regard to case, so group names
            ' "GIS" and "gis" share one node captioned with the first; groups appear in the order
            ' their first module comes in the list.
            Dim pGroup As TreeNode = TV_Modules.Nodes(pModule.AcScriptItemGroupName)
            If pGroup Is Nothing Then pGroup = TV_Modules.Nodes.Add(pModule.AcScriptItemGroupName, pModule.AcScriptItemGroupName)
            ' Only module nodes carry a Tag, and group nodes have none, which is how
            ' SelectedModule tells them apart.
            pGroup.Nodes.Add(New TreeNode(pModule.AcScriptItemName) With {.Tag = pModule, .ToolTipText = pModule.AcScriptItemDescription})
        Next
        TV_Modules.ExpandAll()
        CM_Modules.Items.Add(CMD_Execute)
        TV_Modules.ContextMenuStrip = CM_Modules
        Dim pRight As New Panel With {.Dock = DockStyle.Fill}
        pRight.Controls.AddRange({PG_Settings, TB_Description})
        ' Docking runs from the last control back to the first, so TV_Modules takes the left strip
        ' and pRight fills the rest; inside pRight, TB_Description takes the top before
        ' PG_Settings fills.
        Controls.AddRange({pRight, TV_Modules})
    End Sub

    Private ReadOnly Property SelectedModule As CBoxBase
        Get
            If TV_Modules.SelectedNode Is Nothing Then Return Nothing
            ' A group node has no Tag, so TryCast gives Nothing rather than throwing.
            Return TryCast(TV_Modules.SelectedNode.Tag, CBoxBase)
        End Get
    End Property

    Private Sub TV_Modules_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TV_Modules.AfterSelect
        ' Selecting a group node sets Nothing here, which empties the grid.
        PG_Settings.SelectedObject = SelectedModule
        TB_Description.Text = ""
        If SelectedModule Is Nothing Then Exit Sub
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            TB_Description.Text = SelectedModule.AcScriptItemDescriptionsLong & vbCrLf & vbCrLf & "Eingeführt: " & SelectedModule.DateFunctionIntroduction & ", letzte Änderung: " & SelectedModule.DateFunctionLastUpdate
        Else
            TB_Description.Text = SelectedModule.AcScriptItemDescriptionsLong & vbCrLf & vbCrLf & "Introduced: " & SelectedModule.DateFunctionIntroduction & ", last update: " & SelectedModule.DateFunctionLastUpdate
        End If
    End Sub

    ' A right-click selects the node it is made on, so the menu runs that module.
    Private Sub TV_Modules_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TV_Modules.NodeMouseClick
        If e.Button = MouseButtons.Right Then TV_Modules.SelectedNode = e.Node
    End Sub

    Private Sub CM_Modules_Opening(sender As Object, e As ComponentModel.CancelEventArgs) Handles CM_Modules.Opening
        ' Cancelling keeps the menu from opening over a group node; a right-click outside every
        ' node leaves the earlier selection, so the menu then offers that module.
        e.Cancel = SelectedModule Is Nothing
        If e.Cancel Then Exit Sub
        CMD_Execute.Text = SelectedModule.AcScriptItemName_DISPLAY
        ' A module with AcScriptItemEnabled False still gets the menu, with its entry greyed and
        ' not clickable.
        CMD_Execute.Enabled = SelectedModule.AcScriptItemEnabled
    End Sub

    Private Sub CMD_Execute_Click(sender As Object, e As EventArgs) Handles CMD_Execute.Click
        ' The module gets whichever drawing is active at the click, passed on as it is.
        If SelectedModule IsNot Nothing Then SelectedModule.executeFunction(Application.DocumentManager.MdiActiveDocument)
    End Sub

End Class
