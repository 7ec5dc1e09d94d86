Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

''' <summary>
''' Builds a grid through the RadGrid helpers on the Telerik stand-in and prints what was set on it.
''' </summary>
Module Example

    Sub Main()
        ' Set before the GridColumn values are built, since their constructors prefix this folder
        ' to image URLs; the edit column's empty image becomes "images/ico16_edit.gif".
        HelpersLanbeVia.RadGrid.ImgFolder = "images/"
        Dim grid As New Telerik.Web.UI.RadGrid
        ' Width 0 gives a 100% table; height 300 turns scrolling on at 300 pixels.
        HelpersLanbeVia.RadGrid.SetGeneralSettings(grid, False, "Office", 0, 300)
        Console.WriteLine("Skin {0}, width {1}, scroll {2} at {3}", grid.Skin, grid.MasterTableView.Width, grid.ClientSettings.Scrolling.AllowScroll, grid.ClientSettings.Scrolling.ScrollHeight)

        ' Each constructor is picked by its arguments: edit, bound, then button. With header
        ' wrapping off, "First name" becomes "First&nbsp;name".
        Dim columns As New List(Of HelpersLanbeVia.RadGrid.GridColumn) From {
            New HelpersLanbeVia.RadGrid.GridColumn("Edit", True, 20, GridButtonColumnType.ImageButton, "Edit"),
            New HelpersLanbeVia.RadGrid.GridColumn("FirstName", True, "First name", 120, HorizontalAlign.NotSet, HorizontalAlign.Right),
            New HelpersLanbeVia.RadGrid.GridColumn("Active", True, "", 20, GridButtonColumnType.ImageButton, "", "", "")}
        Dim view As GridTableView = grid.MasterTableView
        HelpersLanbeVia.RadGrid.RenderTableView(view, columns)
        ' Columns are matched by ColumnName; passing True top-aligns every cell.
        HelpersLanbeVia.RadGrid.RenderColumnCreated(columns, view.Columns, True)
        For Each col As Telerik.Web.UI.GridColumn In view.Columns
            Console.Write("{0} {1}: header '{2}', align {3}/{4}", col.GetType().Name, col.UniqueName, col.HeaderText, col.HeaderStyle.HorizontalAlign, col.ItemStyle.HorizontalAlign)
            If TypeOf col Is GridEditCommandColumn Then Console.Write(", image {0}", CType(col, GridEditCommandColumn).EditImageUrl)
            Console.WriteLine()
        Next

        ' GetKeyValue reads the key row at the item's index, so this entry supplies GUID and
        ' Active.
        view.DataKeyValues.Add(New Hashtable From {{"GUID", "a1"}, {"Active", "True"}})
        Dim row As New GridDataItem(view, 0)
        ' Without an ImageButton first in the cell, SetActivateButton changes nothing.
        row.Item("Active").Controls.Add(New ImageButton)
        Dim ajax As New RadAjaxManager
        ' Key "True" reads as active, giving "images/active_true.gif", tooltip "Deactivate" and
        ' one Ajax setting.
        HelpersLanbeVia.RadGrid.SetActivateButton(row, "Active", "Active", "images/active_{0}.gif", "Activate", "Deactivate", ajax, New RadAjaxLoadingPanel)
        Dim button As ImageButton = CType(row.Item("Active").Controls(0), ImageButton)
        Console.WriteLine("Row {0}: button {1} '{2}', {3} Ajax setting(s)", HelpersLanbeVia.RadGrid.GetKeyValue(row, "GUID"), button.ImageUrl, button.ToolTip, ajax.AjaxSettings.Count)
    End Sub

End Module
