' Stand-in for MultiColumnMenuStrip, the column layout part of the MenuStripScroll component,
' which no package registry serves. It lays each top-level menu's drop-down out in as many
' columns as the screen height needs.
Namespace MenuStripScroll

    Friend Class MultiColumnMenuStrip

        Public ReadOnly Property TotalWidthMenuStrip As MenuStrip

        Public Sub New(menuStrip As MenuStrip, parentMenu As ToolStripMenuItem(), overflowing As Boolean)
            TotalWidthMenuStrip = menuStrip
            Dim available = Math.Max(1, Screen.PrimaryScreen.WorkingArea.Height - menuStrip.Height * 2)
            For Each parent In parentMenu
                Dim dropDown = parent.DropDown
                If Not overflowing Then
                    dropDown.LayoutStyle = ToolStripLayoutStyle.VerticalStackWithOverflow
                    Continue For
                End If
                Dim itemHeight = Math.Max(1, If(dropDown.Items.Count > 0, dropDown.Items(0).Height, menuStrip.Height))
                dropDown.LayoutStyle = ToolStripLayoutStyle.Table
                DirectCast(dropDown.LayoutSettings, TableLayoutSettings).ColumnCount =
                    Math.Max(1, CInt(Math.Ceiling(dropDown.Items.Count * itemHeight / available)))
            Next
        End Sub

    End Class

End Namespace
