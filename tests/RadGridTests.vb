Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports Xunit
Imports Col = HelpersLanbeVia.RadGrid.GridColumn

' RadGrid's settings are shared fields, so its tests run one after another.
<Collection("RadGrid")>
Public Class RadGridTests

    ''' <summary>
    ''' Adds the keys to the view's DataKeyValues and builds a data item at that new index, so
    ''' GetKeyValue finds them.
    ''' </summary>
    Private Shared Function Item(view As GridTableView, keys As Hashtable) As GridDataItem
        view.DataKeyValues.Add(keys)
        Return New GridDataItem(view, view.DataKeyValues.Count - 1)
    End Function

    <Fact>
    Public Sub GeneralSettingsSetWidthAndScrolling()
        Dim grid As New Telerik.Web.UI.RadGrid
        ' A width of 0 gives 100 percent, and a height of 200 turns scrolling on at 200 pixels.
        ' Width 640 and height 0 below give 640 pixels and no scrolling.
        HelpersLanbeVia.RadGrid.SetGeneralSettings(grid, False, "Office", 0, 200)
        Assert.Equal(Unit.Percentage(100), grid.MasterTableView.Width)
        Assert.True(grid.ClientSettings.Scrolling.AllowScroll)
        Assert.False(grid.ClientSettings.Scrolling.UseStaticHeaders)
        Assert.Equal(Unit.Pixel(200), grid.ClientSettings.Scrolling.ScrollHeight)
        Assert.False(grid.EnableEmbeddedSkins)
        Dim grid2 As New Telerik.Web.UI.RadGrid
        HelpersLanbeVia.RadGrid.SetGeneralSettings(grid2, True, "Office", 640, 0)
        Assert.Equal(Unit.Pixel(640), grid2.MasterTableView.Width)
        Assert.False(grid2.ClientSettings.Scrolling.AllowScroll)
    End Sub

    <Fact>
    Public Sub ColumnsAreAddedInOrderWithDefaults()
        ' ImgFolder is shared and prefixes the image names set below.
        HelpersLanbeVia.RadGrid.ImgFolder = "img/"
        ' The constructor overload picks the column type. A button type with a command gives an
        ' edit column, and adding confirm text and an image gives a button column. Two alignments
        ' give a bound column, and a header alone gives a checkbox. A list member, value and text
        ' give a drop-down, a format string gives a date column, and a width with an image gives a
        ' client delete column.
        Dim cols As New ArrayList From {
            New Col("Edit", True, 10, GridButtonColumnType.ImageButton, "Edit"),
            New Col("Del", True, "", 10, GridButtonColumnType.ImageButton, "x", "Sure?", "del.gif"),
            New Col("First", True, "First name", 50, HorizontalAlign.NotSet, HorizontalAlign.Right),
            New Col("On", True, "On"),
            New Col("Kind", True, "Kind", 30, "kinds", "ID", "Name", HorizontalAlign.Center, HorizontalAlign.NotSet),
            New Col("Drag", True, "", 5, HorizontalAlign.NotSet, HorizontalAlign.NotSet) With {.ColumnType = HelpersLanbeVia.RadGrid.ColumnType.DragAndDropColumn},
            New Col("When", True, "When", "{0:d}", 40, HorizontalAlign.NotSet, HorizontalAlign.NotSet),
            New Col("Rm", True, 0, "rm.gif"),
            New Col("Tpl", True, "A b", 0, CType(Nothing, System.Web.UI.ITemplate), Nothing)}
        Dim view As New GridTableView
        HelpersLanbeVia.RadGrid.RenderTableView(view, cols)
        ' Columns keep the list's order, and each UniqueName is the Col's name.
        Assert.Equal({"Edit", "Del", "First", "On", "Kind", "Drag", "When", "Rm", "Tpl"}, view.Columns.Select(Function(c) c.UniqueName))
        Dim edit = CType(view.Columns(0), GridEditCommandColumn)
        ' The edit column's three icons are fixed file names under ImgFolder.
        Assert.Equal("img/ico16_edit.gif", edit.EditImageUrl)
        Assert.Equal("img/ico16_update.gif", edit.InsertImageUrl)
        Assert.Equal("img/ico16_cancel.gif", edit.CancelImageUrl)
        Dim btn = CType(view.Columns(1), GridButtonColumn)
        ' An empty header becomes &nbsp;. The button image gets the ImgFolder prefix, while the
        ' client delete image below does not.
        Assert.Equal("&nbsp;", btn.HeaderText)
        Assert.Equal("img/del.gif", btn.ImageUrl)
        Assert.Equal("Del", btn.CommandName)
        Assert.Equal("Sure?", btn.ConfirmText)
        ' Spaces in headers become &nbsp; so they do not wrap, unless WrapHeaderText is set.
        Assert.Equal("First&nbsp;name", view.Columns(2).HeaderText)
        Assert.Equal("First", CType(view.Columns(2), GridBoundColumn).DataField)
        Assert.IsType(Of GridCheckBoxColumn)(view.Columns(3))
        Dim dd = CType(view.Columns(4), GridDropDownColumn)
        Assert.Equal({"kinds", "ID", "Name"}, {dd.ListDataMember, dd.ListValueField, dd.ListTextField})
        ' An item alignment of NotSet on a drop-down falls back to Left.
        Assert.Equal(HorizontalAlign.Left, dd.ItemStyle.HorizontalAlign)
        Assert.IsType(Of GridDragDropColumn)(view.Columns(5))
        Assert.Equal("{0:d}", CType(view.Columns(6), GridDateTimeColumn).DataFormatString)
        Dim rm = CType(view.Columns(7), GridClientDeleteColumn)
        Assert.Equal("rm.gif", rm.ImageUrl)
        ' A width of 0 leaves the header width empty instead of 0 pixels.
        Assert.Equal(Unit.Empty, rm.HeaderStyle.Width)
        Assert.Equal("A b", view.Columns(8).HeaderText)
    End Sub

    <Fact>
    Public Sub WrapHeaderTextKeepsSpaces()
        ' The shared flag is reset in Finally so the other tests still see headers with &nbsp;.
        HelpersLanbeVia.RadGrid.WrapHeaderText = True
        Try
            Assert.Equal("First name", New Col("F", True, "First name", 0, HorizontalAlign.NotSet, HorizontalAlign.NotSet).HeaderText)
        Finally
            HelpersLanbeVia.RadGrid.WrapHeaderText = False
        End Try
    End Sub

    <Fact>
    Public Sub ColumnCreatedAppliesVisibilityWidthsAndAlignments()
        Dim cols As New List(Of Col) From {
            New Col("A", False, "A", 70, HorizontalAlign.Right, HorizontalAlign.Center),
            New Col("D", True, "", 0, HorizontalAlign.NotSet, HorizontalAlign.NotSet) With {.ColumnType = HelpersLanbeVia.RadGrid.ColumnType.DragAndDropColumn}}
        Dim view As New GridTableView
        HelpersLanbeVia.RadGrid.RenderTableView(view, cols)
        ' Applies visibility, width and both alignments from each Col to the matching column;
        ' False leaves vertical alignment alone.
        HelpersLanbeVia.RadGrid.RenderColumnCreated(cols, view.Columns, False)
        Dim a = view.Columns(0)
        Assert.False(a.Visible)
        Assert.Equal(Unit.Pixel(70), a.ItemStyle.Width)
        Assert.Equal(HorizontalAlign.Right, a.HeaderStyle.HorizontalAlign)
        Assert.Equal(HorizontalAlign.Center, a.ItemStyle.HorizontalAlign)
        Assert.Equal(VerticalAlign.NotSet, a.ItemStyle.VerticalAlign)
        ' True sets Top on ordinary columns but not on the drag column.
        HelpersLanbeVia.RadGrid.RenderColumnCreated(cols, view.Columns, True)
        Assert.Equal(VerticalAlign.Top, a.ItemStyle.VerticalAlign)
        Assert.Equal(VerticalAlign.NotSet, view.Columns(1).ItemStyle.VerticalAlign)
        a.ItemStyle.VerticalAlign = VerticalAlign.NotSet
        ' The ArrayList overload without a flag acts like True; the reset just before shows Top
        ' being set again.
        HelpersLanbeVia.RadGrid.RenderColumnCreated(New ArrayList(cols), view.Columns)
        Assert.Equal(VerticalAlign.Top, a.ItemStyle.VerticalAlign)
        Assert.Equal(VerticalAlign.NotSet, view.Columns(1).ItemStyle.VerticalAlign)
    End Sub

    ''' <summary>
    ''' Builds a command item whose first control is a cell holding a label, the shape
    ''' RenderCommandRow fills. Each call replaces the cell's content.
    ''' </summary>
    Private Shared Function CommandItem() As GridCommandItem
        Dim item As New GridCommandItem(New GridTableView)
        item.Controls.Add(New TableCell)
        item.Controls(0).Controls.Add(New Label)
        Return item
    End Function

    <Fact>
    Public Sub CommandRowPostsInitInsertOrRunsScript()
        HelpersLanbeVia.RadGrid.ImgFolder = "img/"
        Dim item = CommandItem()
        ' With no text, script or image, the cell is just emptied.
        HelpersLanbeVia.RadGrid.RenderCommandRow(item, "", "", "")
        Assert.False(item.Controls(0).HasControls)
        ' Text without a script gives a plus icon posting InitInsert and a link showing the text.
        HelpersLanbeVia.RadGrid.RenderCommandRow(item, "New", "")
        Dim row = CType(item.Controls(0).Controls(0), Table).Rows(0)
        Dim icon = CType(row.Cells(0).Controls(0), ImageButton)
        Assert.Equal("img/ico16_plus.gif", icon.ImageUrl)
        Assert.Equal("InitInsert", icon.CommandName)
        Assert.Equal("New", CType(row.Cells(1).Controls(0), LinkButton).Text)
        ' With a script, the image runs it on click. The link gets a default text and the script
        ' followed by return false, so following the link does not navigate.
        HelpersLanbeVia.RadGrid.RenderCommandRow(item, "", "go()", "p.gif")
        row = CType(item.Controls(0).Controls(0), Table).Rows(0)
        Assert.Equal("go()", CType(row.Cells(0).Controls(0), Image).Attributes("onclick"))
        Dim link = CType(row.Cells(1).Controls(0), HyperLink)
        Assert.Equal("Add new ...", link.Text)
        Assert.Equal("go(); return false", link.Attributes("onclick"))
    End Sub

    <Fact>
    Public Sub CommandRowWithExtraControl()
        Dim item = CommandItem()
        Dim extra As New Label
        ' The Boolean form with False and an extra control gives a single cell holding that
        ' control.
        HelpersLanbeVia.RadGrid.RenderCommandRow(item, False, "", "", "", extra)
        Dim row = CType(item.Controls(0).Controls(0), Table).Rows(0)
        Assert.Single(row.Cells)
        Assert.Same(extra, row.Cells(0).Controls(0))
        ' True adds the insert command, whose link sits in the second cell.
        HelpersLanbeVia.RadGrid.RenderCommandRow(item, True, "Add", "", "", Nothing)
        row = CType(item.Controls(0).Controls(0), Table).Rows(0)
        Assert.Equal(2, row.Cells.Count)
        Assert.Equal("InitInsert", CType(row.Cells(1).Controls(0), LinkButton).CommandName)
        ' With neither, the row has no cells.
        HelpersLanbeVia.RadGrid.RenderCommandRow(item, False, "", "", "", Nothing)
        Assert.Empty(CType(item.Controls(0).Controls(0), Table).Rows(0).Cells)
    End Sub

    <Fact>
    Public Sub KeyValueAndButtonStates()
        Dim view As New GridTableView
        view.Columns.Add(New GridButtonColumn With {.UniqueName = "Act"})
        Dim active = Item(view, New Hashtable From {{"GUID", "g1"}, {"IsActive", "True"}, {"State", "A"}})
        Dim inactive = Item(view, New Hashtable From {{"GUID", "g2"}, {"IsActive", "0"}, {"State", "B"}})
        Assert.Equal("g2", HelpersLanbeVia.RadGrid.GetKeyValue(inactive, "GUID"))
        ' An edit form item at index 0 reads the same keys as the data item there.
        Assert.Equal("g1", HelpersLanbeVia.RadGrid.GetKeyValue(New GridEditFormItem(view, 0), "GUID"))
        ' Index -1, as for a new row, has no keys and gives an empty string.
        Assert.Equal("", HelpersLanbeVia.RadGrid.GetKeyValue(New GridDataItem(view, -1), "GUID"))
        Dim id = Guid.NewGuid()
        ' A key that is not a string comes back through ToString.
        Assert.Equal(id.ToString(), HelpersLanbeVia.RadGrid.GetKeyValue(Item(view, New Hashtable From {{"GUID", id}}), "GUID"))
        Dim ajax As New RadAjaxManager
        For Each it In {active, inactive}
            it.Item("Act").Controls.Add(New ImageButton)
            ' The image name takes the state as lower-case true or false. The tooltip names the
            ' action a click would take: Off for the active row, On for the inactive one. IsActive
            ' values True and 0 are both read.
            HelpersLanbeVia.RadGrid.SetActivateButton(it, "Act", "IsActive", "a_{0}.gif", "On", "Off", ajax, Nothing)
        Next
        Dim b1 = CType(active.Item("Act").Controls(0), ImageButton)
        Dim b2 = CType(inactive.Item("Act").Controls(0), ImageButton)
        Assert.Equal({"a_true.gif", "Off", "a_false.gif", "On"}, {b1.ImageUrl, b1.ToolTip, b2.ImageUrl, b2.ToolTip})
        Assert.Equal(2, ajax.AjaxSettings.Count)
        ' Each button is both the trigger and the updated control of its own AJAX setting.
        Assert.Same(b1, ajax.AjaxSettings(0).AjaxControl)
        Assert.Same(b1, ajax.AjaxSettings(0).UpdatedControl)
        ' A State equal to A picks the first image and tooltip; any other value picks the second.
        HelpersLanbeVia.RadGrid.SetTwoStatesButton(active, "Act", "State", "A", "1.gif", "2.gif", "one", "two", ajax, Nothing)
        HelpersLanbeVia.RadGrid.SetTwoStatesButton(inactive, "Act", "State", "A", "1.gif", "2.gif", "one", "two", ajax, Nothing)
        Assert.Equal({"1.gif", "one", "2.gif", "two"}, {b1.ImageUrl, b1.ToolTip, b2.ImageUrl, b2.ToolTip})
        ' This item has only IsActive, and its cell holds a label instead of an image button.
        Dim plain = Item(view, New Hashtable From {{"IsActive", "True"}})
        plain.Item("Act").Controls.Add(New Label)
        HelpersLanbeVia.RadGrid.SetActivateButton(plain, "Act", "IsActive", "a_{0}.gif", "On", "Off", ajax, Nothing)
        Assert.Equal(4, ajax.AjaxSettings.Count)
    End Sub

    <Fact>
    Public Sub CheckBoxInEditModeReadsBack()
        Dim view As New GridTableView
        view.Columns.Add(New GridBoundColumn With {.UniqueName = "Act"})
        Dim row = Item(view, New Hashtable From {{"IsActive", "False"}})
        ' Outside edit mode nothing is added, and the value reads back 0.
        HelpersLanbeVia.RadGrid.SetButtonCheckBox(row, "IsActive", "Act", True)
        Assert.False(row.Item("Act").HasControls)
        Assert.Equal(0, HelpersLanbeVia.RadGrid.GetActivateButtonCheckBoxValue(row, "Act"))
        row.IsInEditMode = True
        ' In edit mode the checkbox follows the row's IsActive value of False.
        HelpersLanbeVia.RadGrid.SetButtonCheckBox(row, "IsActive", "Act", True)
        Assert.Equal(0, HelpersLanbeVia.RadGrid.GetActivateButtonCheckBoxValue(row, "Act"))
        ' A new row has no keys, yet its checkbox comes out checked and reads back 1.
        Dim newRow As New GridDataItem(view, -1) With {.IsInEditMode = True}
        HelpersLanbeVia.RadGrid.SetButtonCheckBox(newRow, "IsActive", "Act", True)
        Assert.Equal(1, HelpersLanbeVia.RadGrid.GetActivateButtonCheckBoxValue(newRow, "Act"))
    End Sub

End Class
