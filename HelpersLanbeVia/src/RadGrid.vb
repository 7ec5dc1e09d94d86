' Builds Telerik RadGrid columns, command rows and row buttons from plain GridColumn descriptions,
' so a page can describe its columns as a list instead of markup. A caller first sets the shared
' image and header-wrap settings, then constructs GridColumn values, whose constructors apply
' those settings through SetDefaultValues. RenderTableView then adds one Telerik column per
' description, named by ColumnName. RenderColumnCreated later finds those columns by that name and
' applies visibility, width and alignment. The command-row and button helpers work on individual
' grid items, reading row values through GetKeyValue.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

''' <summary>
''' Telerik rad grid common functions
''' </summary>
Public Class RadGrid

    ''' <summary>
    ''' Shared fields have one copy per application domain, so a value set through the write-only
    ''' properties below affects every grid built afterwards, not just the current page.
    ''' </summary>
    Private Shared _wrapHeaderText As Boolean = False
    ''' <summary>
    ''' Relative folder prepended to every icon name; the defaults resolve to paths such as
    ''' "../../_images/ico16_edit.gif".
    ''' </summary>
    Private Shared _imgFolder As String = "../../_images/"
    Private Shared _imgURLEdit As String = "ico16_edit.gif"
    Private Shared _imgURLUpdate As String = "ico16_update.gif"
    Private Shared _imgURLCancel As String = "ico16_cancel.gif"

#Region "############## Properties: Consts"

    ''' <summary>
    ''' Applies grid-wide options; a width of 0 stretches the master table to 100% of its container,
    ''' while any other value is taken as pixels.
    ''' </summary>
    Public Shared Sub SetGeneralSettings( _
        ByVal rGrid As Telerik.Web.UI.RadGrid, _
        ByVal enableEmbeddedSkins As Boolean, _
        ByVal skin As String, _
        ByVal width As Integer, _
        ByVal scrollHeight As Integer)

        With rGrid
            .AutoGenerateColumns = False
            .EnableEmbeddedSkins = enableEmbeddedSkins
            .Skin = skin
            If width = 0 Then
                .MasterTableView.Width = Unit.Percentage(100)
            Else
                .MasterTableView.Width = Unit.Pixel(width)
            End If
            ' A scrollHeight of 0 or less leaves the grid's scrolling settings untouched, so no
            ' scrollbars are switched on.
            If scrollHeight > 0 Then
                .ClientSettings.Scrolling.AllowScroll = True
                .ClientSettings.Scrolling.SaveScrollPosition = True
                ' Headers scroll with the rows because static headers are turned off here.
                .ClientSettings.Scrolling.UseStaticHeaders = False
                .ClientSettings.Scrolling.ScrollHeight = Unit.Pixel(scrollHeight)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns "" unless namingContainer is an edit form item or data item with an index of 0 or
    ''' more. guidField must be one of the table view's DataKeyNames.
    ''' </summary>
    Public Shared Function GetKeyValue( _
        ByVal namingContainer As Control, _
        ByVal guidField As String) As String

        ' Stays "" for any other container type and for items whose ItemIndex is -1.
        Dim gKeyValue As String = ""
        ' Select Case True runs only the first Case whose TypeOf test is true.
        Select Case True
            Case TypeOf namingContainer Is GridEditFormItem
                With CType(namingContainer, GridEditFormItem)
                    If .ItemIndex > -1 Then
                        ' The data key is looked up by row index in the owner table view;
                        ' Convert.ToString turns Nothing or DBNull into "". A guidField missing
                        ' from DataKeyNames fails here rather than returning "".
                        gKeyValue = Convert.ToString(.OwnerTableView.DataKeyValues(.ItemIndex).Item(guidField))
                    End If
                End With
            Case TypeOf namingContainer Is GridDataItem
                With CType(namingContainer, GridDataItem)
                    If .ItemIndex > -1 Then
                        gKeyValue = Convert.ToString(.OwnerTableView.DataKeyValues(.ItemIndex).Item(guidField))
                    End If
                End With
        End Select
        Return gKeyValue
    End Function

#End Region

#Region "############## Properties: Let"

    ''' <summary>
    ''' Read only by SetDefaultValues, so setting it affects GridColumn values constructed
    ''' afterwards, not ones that already exist.
    ''' </summary>
    Public Shared WriteOnly Property WrapHeaderText() As Boolean
        Set(ByVal value As Boolean)
            _wrapHeaderText = value
        End Set
    End Property

    ''' <summary>
    ''' Also used by both CommandRowTemplate overloads, so it changes the add-new icon path at
    ''' render time.
    ''' </summary>
    Public Shared WriteOnly Property ImgFolder() As String
        Set(ByVal value As String)
            _imgFolder = value
        End Set
    End Property

    ''' <summary>
    ''' Default edit icon name, used when a GridColumn is constructed without an ImageURL.
    ''' </summary>
    Public Shared WriteOnly Property ImgURLEdit() As String
        Set(ByVal value As String)
            _imgURLEdit = value
        End Set
    End Property

    ''' <summary>
    ''' Default update icon name; RenderEditColumn uses it for both the insert and update buttons.
    ''' </summary>
    Public Shared WriteOnly Property ImgURLUpdate() As String
        Set(ByVal value As String)
            _imgURLUpdate = value
        End Set
    End Property

    Public Shared WriteOnly Property ImgURLCancel() As String
        Set(ByVal value As String)
            _imgURLCancel = value
        End Set
    End Property

#End Region

#Region "############## Render: Visible columns"

    ''' <summary>
    ''' Adds one Telerik column per description, in list order. The private Render*Column helpers
    ''' each build one column type and copy the relevant GridColumn fields onto it.
    ''' </summary>
    Public Shared Sub RenderTableView( _
       ByVal tableView As GridTableView, _
       ByVal gridColumns As List(Of GridColumn))

        For Each gridCol As GridColumn In gridColumns
            ' There is no Case Else, so a ColumnType value outside the enum adds nothing.
            Select Case gridCol.ColumnType
                Case ColumnType.EditColumn
                    RenderEditColumn(tableView, gridCol)
                Case ColumnType.ButtonColumn
                    RenderButtonColumn(tableView, gridCol)
                Case ColumnType.BoundColumn
                    RenderBoundColumn(tableView, gridCol)
                Case ColumnType.CheckBoxColumn
                    RenderCheckBoxColumn(tableView, gridCol)
                Case ColumnType.DropDownListColumn
                    RenderDropDownColumn(tableView, gridCol)
                Case ColumnType.DragAndDropColumn
                    RenderDragDropColumn(tableView, gridCol)
                Case ColumnType.DateTimeColumn
                    RenderDateTimeColumn(tableView, gridCol)
                Case ColumnType.ClientDeleteColumn
                    RenderClientDeleteColumn(tableView, gridCol)
                Case ColumnType.TemplateColumn
                    RenderTemplateColumn(tableView, gridCol)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Same dispatch as the List overload, for untyped lists.
    ''' </summary>
    Public Shared Sub RenderTableView( _
       ByVal tableView As GridTableView, _
       ByVal gridColumns As ArrayList)

        For Each dataChild As Object In gridColumns
            ' Each element is unboxed to GridColumn; an element of any other type throws
            ' InvalidCastException.
            Dim gridCol As GridColumn = CType(dataChild, GridColumn)
            Select Case gridCol.ColumnType
                Case ColumnType.EditColumn
                    RenderEditColumn(tableView, gridCol)
                Case ColumnType.ButtonColumn
                    RenderButtonColumn(tableView, gridCol)
                Case ColumnType.BoundColumn
                    RenderBoundColumn(tableView, gridCol)
                Case ColumnType.CheckBoxColumn
                    RenderCheckBoxColumn(tableView, gridCol)
                Case ColumnType.DropDownListColumn
                    RenderDropDownColumn(tableView, gridCol)
                Case ColumnType.DragAndDropColumn
                    RenderDragDropColumn(tableView, gridCol)
                Case ColumnType.DateTimeColumn
                    RenderDateTimeColumn(tableView, gridCol)
                Case ColumnType.ClientDeleteColumn
                    RenderClientDeleteColumn(tableView, gridCol)
                Case ColumnType.TemplateColumn
                    RenderTemplateColumn(tableView, gridCol)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Replaces the content of the command item's first child control with an add-new row. When the
    ''' item has no controls, nothing changes.
    ''' </summary>
    Public Shared Sub RenderCommandRow(ByVal cmdItem As GridCommandItem, _
    ByVal AddNewText As String, ByVal JsInsteadCommand As String, Optional ByVal AddNewIcon As String = "")

        If cmdItem.HasControls Then
            ' Existing content is cleared before any check, so a call with all three texts empty
            ' leaves the row blank.
            cmdItem.Controls.Item(0).Controls.Clear()
            ' The three strings are joined and compared with "", so this is true when any of them
            ' is non-empty; ("", "", "") adds nothing, while ("", "", "plus.gif") adds the row
            ' with default text.
            If AddNewText & JsInsteadCommand & AddNewIcon > "" Then
                cmdItem.Controls.Item(0).Controls.Add(CommandRowTemplate(AddNewText, JsInsteadCommand, AddNewIcon))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Render command row based on different conditions
    ''' </summary>
    Public Shared Sub RenderCommandRow(ByVal cmdItem As GridCommandItem, _
            ByVal AddInsertCommand As Boolean, ByVal AddNewText As String, ByVal IconURL As String, _
            ByVal JsInsteadCommand As String, ByVal AddControl As Control)

        ' Unlike the other overload, a template is always added once the item has controls, even
        ' when it holds no cells.
        If cmdItem.HasControls Then
            cmdItem.Controls.Item(0).Controls.Clear()
            cmdItem.Controls.Item(0).Controls.Add(CommandRowTemplate( _
                AddInsertCommand, AddNewText, IconURL, JsInsteadCommand, AddControl))
        End If
    End Sub

    ''' <summary>
    ''' Applies layout to columns the grid has created, matching each description to a column by its
    ''' unique name. Descriptions with no matching column are skipped.
    ''' </summary>
    Public Shared Sub RenderColumnCreated(ByVal gridColumns As List(Of GridColumn), _
            ByVal eColumns As GridColumnCollection, ByVal ForceVerticalAlignTop As Boolean)

        For Each gColumn As GridColumn In gridColumns
            Dim eColumn As Telerik.Web.UI.GridColumn = eColumns.FindByUniqueNameSafe(gColumn.ColumnName)
            If eColumn IsNot Nothing Then
                eColumn.Visible = gColumn.Visible

                ' A width of 0 or less keeps the grid's own width; a positive Integer converts to
                ' a pixel Unit.
                If gColumn.Width > 0 Then
                    eColumn.HeaderStyle.Width = gColumn.Width
                    eColumn.ItemStyle.Width = gColumn.Width
                End If

                eColumn.HeaderStyle.HorizontalAlign = gColumn.HAlignHeader
                eColumn.ItemStyle.HorizontalAlign = gColumn.HAlignItem

                ' Drag-and-drop columns never get a vertical alignment. Other columns get Top only
                ' when ForceVerticalAlignTop is set, otherwise NotSet; IIf returns Object, so the
                ' result is converted back to VerticalAlign.
                eColumn.ItemStyle.VerticalAlign = IIf(gColumn.ColumnType = ColumnType.DragAndDropColumn, VerticalAlign.NotSet, IIf(ForceVerticalAlignTop, VerticalAlign.Top, VerticalAlign.NotSet))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same as the List overload, except that non-drag-drop columns are always aligned to the top.
    ''' </summary>
    Public Shared Sub RenderColumnCreated(ByVal gridColumns As ArrayList, _
            ByVal eColumns As GridColumnCollection)

        For Each dataChild As Object In gridColumns
            Dim gColumn As GridColumn = CType(dataChild, GridColumn)
            Dim eColumn As Telerik.Web.UI.GridColumn = eColumns.FindByUniqueNameSafe(gColumn.ColumnName)
            If eColumn IsNot Nothing Then
                eColumn.Visible = gColumn.Visible

                If gColumn.Width > 0 Then
                    eColumn.HeaderStyle.Width = gColumn.Width
                    eColumn.ItemStyle.Width = gColumn.Width
                End If

                eColumn.HeaderStyle.HorizontalAlign = gColumn.HAlignHeader
                eColumn.ItemStyle.HorizontalAlign = gColumn.HAlignItem
                eColumn.ItemStyle.VerticalAlign = IIf(gColumn.ColumnType = ColumnType.DragAndDropColumn, _
                    VerticalAlign.NotSet, VerticalAlign.Top)
            End If
        Next
    End Sub

#Region "### Command Item"

    ''' <summary>
    ''' Builds a one-row, full-width table with an icon cell and a text cell. With no jsCommand,
    ''' both controls post back with the InitInsert command, which RadGrid handles by opening its
    ''' insert form. With a jsCommand, both only run that script on the client.
    ''' </summary>
    Private Shared Function CommandRowTemplate(ByVal AddNewText As String, ByVal jsCommand As String, Optional ByVal AddNewIcon As String = "") As Table
        Dim tbTemplate As New Table
        Dim trTemplate As New TableRow
        Dim tcTemplate As TableCell

        ' Empty arguments fall back to a plus icon under _imgFolder and the text "Add new ...".
        If AddNewIcon = "" Then AddNewIcon = "ico16_plus.gif"
        If AddNewText = "" Then AddNewText = "Add new ..."

        'Icon
        tcTemplate = New TableCell
        If jsCommand = "" Then
            Dim imgbAddNew As New ImageButton
            imgbAddNew.ImageUrl = _imgFolder & AddNewIcon
            imgbAddNew.CommandName = "InitInsert"
            tcTemplate.Controls.Add(imgbAddNew)
        Else
            Dim imgAddNew As New Image
            imgAddNew.ImageUrl = _imgFolder & AddNewIcon
            imgAddNew.Style.Add("cursor", "pointer")
            imgAddNew.Attributes.Add("onclick", jsCommand)
            tcTemplate.Controls.Add(imgAddNew)
        End If
        ' A 1-pixel cell width lets the icon cell shrink to its content, so the text cell takes
        ' the remaining width.
        tcTemplate.Width = Unit.Pixel(1)
        trTemplate.Cells.Add(tcTemplate)

        'Add new text
        tcTemplate = New TableCell
        If jsCommand = "" Then
            Dim lnkAddNew As New LinkButton
            lnkAddNew.Text = AddNewText
            lnkAddNew.CommandName = "InitInsert"
            tcTemplate.Controls.Add(lnkAddNew)
        Else
            Dim hlAddNew As New HyperLink
            hlAddNew.Text = AddNewText
            hlAddNew.NavigateUrl = "#"
            ' Appending "; return false" stops the browser from following the "#" link after the
            ' script runs.
            hlAddNew.Attributes.Add("onclick", jsCommand & "; return false")
            tcTemplate.Controls.Add(hlAddNew)
        End If
        tcTemplate.Style.Add("text-align", "left")
        trTemplate.Cells.Add(tcTemplate)

        tbTemplate.Rows.Add(trTemplate)

        tbTemplate.CellSpacing = 2
        tbTemplate.Width = Unit.Percentage(100)

        Return tbTemplate
    End Function

    ''' <summary>
    ''' Like the other template, but the add-new icon and text are built only when AddInsertCommand
    ''' is true. An optional AddControl is placed in a narrow right-aligned last cell. With
    ''' AddInsertCommand false and no AddControl, the row has no cells.
    ''' </summary>
    Private Shared Function CommandRowTemplate(ByVal AddInsertCommand As Boolean, ByVal AddNewText As String, ByVal IconURL As String, ByVal JsCommand As String, ByVal AddControl As Control) As Table
        Dim tbTemplate As New Table
        Dim trTemplate As New TableRow
        Dim tcTemplate As TableCell

        ' Here the icon argument is a file name under _imgFolder, just as AddNewIcon is in the
        ' other overload.
        If IconURL = "" Then IconURL = "ico16_plus.gif"
        If AddNewText = "" Then AddNewText = "Add new ..."

        If AddInsertCommand Then
            'Icon
            tcTemplate = New TableCell
            If JsCommand = "" Then
                Dim imgbAddNew As New ImageButton
                imgbAddNew.ImageUrl = _imgFolder & IconURL
                imgbAddNew.CommandName = "InitInsert"
                tcTemplate.Controls.Add(imgbAddNew)
            Else
                Dim imgAddNew As New Image
                imgAddNew.ImageUrl = _imgFolder & IconURL
                imgAddNew.Style.Add("cursor", "pointer")
                imgAddNew.Attributes.Add("onclick", JsCommand)
                tcTemplate.Controls.Add(imgAddNew)
            End If
            tcTemplate.Width = Unit.Pixel(1)
            trTemplate.Cells.Add(tcTemplate)

            'Add new text
            tcTemplate = New TableCell
            If JsCommand = "" Then
                Dim lnkAddNew As New LinkButton
                lnkAddNew.Text = AddNewText
                lnkAddNew.CommandName = "InitInsert"
                tcTemplate.Controls.Add(lnkAddNew)
            Else
                Dim hlAddNew As New HyperLink
                hlAddNew.Text = AddNewText
                hlAddNew.NavigateUrl = "#"
                hlAddNew.Attributes.Add("onclick", JsCommand & "; return false")
                tcTemplate.Controls.Add(hlAddNew)
            End If
            tcTemplate.Style.Add("text-align", "left")
            trTemplate.Cells.Add(tcTemplate)
        End If

        ' The given control is moved into this table, so it should not already be placed elsewhere
        ' in the page.
        If AddControl IsNot Nothing Then
            tcTemplate = New TableCell
            tcTemplate.Width = Unit.Pixel(1)
            tcTemplate.HorizontalAlign = HorizontalAlign.Right
            tcTemplate.Controls.Add(AddControl)
            trTemplate.Cells.Add(tcTemplate)
        End If

        tbTemplate.Rows.Add(trTemplate)

        tbTemplate.CellSpacing = 2
        tbTemplate.Width = Unit.Percentage(100)

        Return tbTemplate
    End Function

#End Region

#End Region

#Region "############## Render: Grid Columns"

    ''' <summary>
    ''' Edit buttons use ImageURL, while insert and update both use ImageURLUpdate. These are
    ''' already prefixed with _imgFolder by SetDefaultValues. Visibility and width are left to
    ''' RenderColumnCreated.
    ''' </summary>
    Private Shared Sub RenderEditColumn(ByRef tableView As GridTableView, ByVal gridCol As GridColumn)
        Dim editCol As GridEditCommandColumn = New GridEditCommandColumn
        ' Like most helpers here, the column joins the table view before its properties are set.
        tableView.Columns.Add(editCol)
        With editCol
            .UniqueName = gridCol.ColumnName
            .ButtonType = gridCol.ButtonType
            .EditText = gridCol.ButtonText
            .EditImageUrl = gridCol.ImageURL
            .InsertImageUrl = gridCol.ImageURLUpdate
            .UpdateImageUrl = gridCol.ImageURLUpdate
            .CancelImageUrl = gridCol.ImageURLCancel
            .ItemStyle.Wrap = False
            ' A 1-pixel header width keeps the column as narrow as its buttons, which cannot wrap.
            .HeaderStyle.Width = Unit.Pixel(1)
        End With
    End Sub

    ''' <summary>
    ''' CommandName comes from the button column constructor, which sets it equal to the column
    ''' name. A click raises that command in the grid's ItemCommand after confirmation.
    ''' </summary>
    Private Shared Sub RenderButtonColumn(ByRef tableView As GridTableView, ByVal gridCol As GridColumn)
        Dim btnCol As GridButtonColumn = New GridButtonColumn
        tableView.Columns.Add(btnCol)
        With btnCol
            .HeaderText = gridCol.HeaderText
            .UniqueName = gridCol.ColumnName
            .CommandName = gridCol.CommandName
            .Text = gridCol.ButtonText
            .ButtonType = gridCol.ButtonType
            .ImageUrl = gridCol.ImageURL
            .ConfirmText = gridCol.ButtonConfirmText
            ' When ConfirmText is non-empty, confirmation is shown in a 300x120-pixel RadWindow
            ' instead of a browser dialog.
            .ConfirmDialogType = GridConfirmDialogType.RadWindow
            .ConfirmDialogHeight = Unit.Pixel(120)
            .ConfirmDialogWidth = Unit.Pixel(300)
            .ItemStyle.Width = Unit.Pixel(1)
            .ItemStyle.HorizontalAlign = HorizontalAlign.Center
        End With
    End Sub

    ''' <summary>
    ''' Binds the column to the data field of the same name as ColumnName; width, alignment and
    ''' visibility are applied later by RenderColumnCreated.
    ''' </summary>
    Private Shared Sub RenderBoundColumn(ByRef tableView As GridTableView, ByVal gridCol As GridColumn)
        Dim boundCol As GridBoundColumn = New GridBoundColumn
        tableView.Columns.Add(boundCol)
        With boundCol
            .DataField = gridCol.ColumnName
            .UniqueName = gridCol.ColumnName
            .HeaderText = gridCol.HeaderText
        End With
    End Sub

    Private Shared Sub RenderCheckBoxColumn(ByRef tableView As GridTableView, ByVal gridCol As GridColumn)
        Dim checkBoxCol As GridCheckBoxColumn = New GridCheckBoxColumn
        tableView.Columns.Add(checkBoxCol)
        With checkBoxCol
            .DataField = gridCol.ColumnName
            .UniqueName = gridCol.ColumnName
            .Visible = gridCol.Visible
            .HeaderText = gridCol.HeaderText
            ' The Integer width converts to pixels; the checkbox constructor defaults it to 1,
            ' which keeps the column narrow.
            .HeaderStyle.Width = gridCol.Width
            .ItemStyle.HorizontalAlign = HorizontalAlign.Center
        End With
    End Sub

    ''' <summary>
    ''' The drop-down's items come from the list data member, with its value and text fields. The
    ''' cell's value is DataField, which is ColumnName.
    ''' </summary>
    Private Shared Sub RenderDropDownColumn(ByRef tableView As GridTableView, ByVal gridCol As GridColumn)
        Dim dropDownCol As GridDropDownColumn = New GridDropDownColumn()
        tableView.Columns.Add(dropDownCol)
        With dropDownCol
            .DataField = gridCol.ColumnName
            .UniqueName = gridCol.ColumnName
            .Visible = gridCol.Visible
            .HeaderText = gridCol.HeaderText

            .ListDataMember = gridCol.DataMember
            .ListValueField = gridCol.DataValueField
            .ListTextField = gridCol.DataTextField
            .DropDownControlType = GridDropDownColumnControlType.DropDownList

            ' Unit.Pixel is always applied here, so a width of 0 gives a zero-pixel item style
            ' width.
            .ItemStyle.Width = Unit.Pixel(gridCol.Width)
            .ItemStyle.HorizontalAlign = gridCol.HAlignItem
        End With
    End Sub

    Private Shared Sub RenderDragDropColumn(ByRef tableView As GridTableView, ByVal gridCol As GridColumn)
        Dim dragDropCol As GridDragDropColumn = New GridDragDropColumn
        tableView.Columns.Add(dragDropCol)
        With dragDropCol
            .UniqueName = gridCol.ColumnName
            .Visible = gridCol.Visible
            .HeaderStyle.Width = Unit.Pixel(gridCol.Width)
        End With
    End Sub

    ''' <summary>
    ''' DataField is assigned twice; the second value, gridCol.DataField, is the one kept. The
    ''' date-time constructor sets it equal to the column name.
    ''' </summary>
    Private Shared Sub RenderDateTimeColumn(ByRef tableView As GridTableView, ByVal gridCol As GridColumn)
        Dim dateCol As GridDateTimeColumn = New GridDateTimeColumn()
        tableView.Columns.Add(dateCol)
        With dateCol
            .DataField = gridCol.ColumnName
            .UniqueName = gridCol.ColumnName
            .Visible = gridCol.Visible
            .HeaderText = gridCol.HeaderText

            .DataField = gridCol.DataField
            .DataFormatString = gridCol.DataFormatString
            ' Editing uses a date-only picker, even when DataFormatString shows a time.
            .PickerType = GridDateTimeColumnPickerType.DatePicker

            .ItemStyle.Width = Unit.Pixel(gridCol.Width)
            .ItemStyle.HorizontalAlign = gridCol.HAlignItem
            .MinDate = New Date(1899, 12, 31)
        End With
    End Sub

    ''' <summary>
    ''' Deletes the row on the client without a postback. Its constructor skips SetDefaultValues, so
    ''' ImageURL is used exactly as passed, without _imgFolder.
    ''' </summary>
    Private Shared Sub RenderClientDeleteColumn(ByRef tableView As GridTableView, ByVal gridCol As GridColumn)
        Dim gDCol As GridClientDeleteColumn = New GridClientDeleteColumn
        tableView.Columns.Add(gDCol)
        With gDCol
            .UniqueName = gridCol.ColumnName
            .Visible = gridCol.Visible

            .ButtonType = gridCol.ButtonType
            .ImageUrl = gridCol.ImageURL

            ' Width applies only when positive, so 0 keeps the grid's default header width.
            If gridCol.Width > 0 Then
                .HeaderStyle.Width = Unit.Pixel(gridCol.Width)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Unlike the other helpers, this one fills in the column, including its templates, before
    ''' adding it to the table view. Its constructor skips SetDefaultValues, so an empty header text
    ''' stays empty.
    ''' </summary>
    Private Shared Sub RenderTemplateColumn(ByRef tableView As GridTableView, ByVal gridCol As GridColumn)
        Dim templateCol As New GridTemplateColumn
        With templateCol
            .UniqueName = gridCol.ColumnName
            .DataField = gridCol.ColumnName
            .HeaderText = gridCol.HeaderText
            If gridCol.Width > 0 Then
                .HeaderStyle.Width = Unit.Pixel(gridCol.Width)
            End If
            .ItemTemplate = gridCol.ItemTemplate
            ' With no edit template, the column keeps the grid's default edit rendering.
            If gridCol.EditItemTemplate IsNot Nothing Then
                .EditItemTemplate = gridCol.EditItemTemplate
            End If
        End With

        tableView.Columns.Add(templateCol)
    End Sub
#End Region

#Region "############## Render: Buttons"

#Region "######## Activate button (one command button with setActive command)"

    ''' <summary>
    ''' Shows the current on/off state of a row as an image button. The boolean is read from the
    ''' row's data key valueColumnName, so that field must be in DataKeyNames. A value CBool cannot
    ''' convert, such as "", throws InvalidCastException.
    ''' </summary>
    Public Shared Sub SetActivateButton( _
             ByVal dItem As Telerik.Web.UI.GridDataItem, _
             ByVal commandName As String, _
             ByVal valueColumnName As String, _
             ByVal iconTrueFalse As String, _
             ByVal toolTipActivate As String, _
             ByVal toolTipDeactivate As String, _
             ByVal rAjaxManager As Telerik.Web.UI.RadAjaxManager, _
             ByVal rAjaxLoadPanel As Telerik.Web.UI.RadAjaxLoadingPanel)

        ' Only acts when the cell's first control is an ImageButton; other cell contents are left
        ' untouched.
        If dItem.Item(commandName).HasControls AndAlso _
           TypeOf dItem.Item(commandName).Controls(0) Is ImageButton Then

            Dim isActive As Boolean = CBool(HelpersLanbeVia.RadGrid.GetKeyValue(dItem, valueColumnName))
            Dim imgButtonA As ImageButton = CType(dItem.Item(commandName).Controls(0), ImageButton)

            ' iconTrueFalse is a format string: with "ico_{0}.gif" an active row gets
            ' "ico_true.gif" and an inactive one "ico_false.gif".
            imgButtonA.ImageUrl = String.Format(iconTrueFalse, isActive.ToString.ToLower)
            ' The tooltip names the action a click performs, so an active row shows the deactivate
            ' text.
            imgButtonA.ToolTip = IIf(isActive, toolTipDeactivate, toolTipActivate)
            ' Registers the button as both trigger and updated control, so a click refreshes only
            ' the button, with the loading panel shown.
            rAjaxManager.AjaxSettings.AddAjaxSetting(imgButtonA, imgButtonA, rAjaxLoadPanel)
        End If
    End Sub

#End Region

#Region "######## Two states: Button(2) command"

    ''' <summary>
    ''' Chooses between two icons and tooltips by comparing the row's data key value as a string
    ''' with isState1Value. For example, a key value "1" with isState1Value "1" gives state 1, and
    ''' any other value gives state 2.
    ''' </summary>
    Public Shared Sub SetTwoStatesButton( _
               ByVal dItem As Telerik.Web.UI.GridDataItem, _
               ByVal commandName As String, _
               ByVal valueColumnName As String, _
               ByVal isState1Value As String, _
               ByVal iconState1 As String, _
               ByVal iconState2 As String, _
               ByVal toolTipState1 As String, _
               ByVal toolTipState2 As String, _
               ByVal rAjaxManager As Telerik.Web.UI.RadAjaxManager, _
               ByVal rAjaxLoadPanel As Telerik.Web.UI.RadAjaxLoadingPanel)

        If dItem.Item(commandName).HasControls AndAlso TypeOf dItem.Item(commandName).Controls(0) Is ImageButton Then

            Dim isState1 As Boolean = HelpersLanbeVia.RadGrid.GetKeyValue(dItem, _
                        valueColumnName) = isState1Value
            Dim imgButtonA As ImageButton = CType(dItem.Item(commandName).Controls(0), ImageButton)

            imgButtonA.ImageUrl = IIf(isState1, iconState1, iconState2)
            imgButtonA.ToolTip = IIf(isState1, toolTipState1, toolTipState2)
            rAjaxManager.AjaxSettings.AddAjaxSetting(imgButtonA, imgButtonA, rAjaxLoadPanel)
        End If
    End Sub

#End Region

#Region ""

    ''' <summary>
    ''' Adds a CheckBox to the command cell, but only while the row is in edit mode. Existing rows
    ''' show their stored key value, while a row with index -1 keeps defaultValue.
    ''' </summary>
    Public Shared Sub SetButtonCheckBox( _
       ByVal dItem As Telerik.Web.UI.GridDataItem, _
       ByVal dataKeyName As String, _
       ByVal commandName As String, _
       ByVal defaultValue As Boolean)

        If dItem.IsInEditMode Then
            If dItem.ItemIndex > -1 Then
                ' The key value must convert with CBool; an empty or non-boolean string throws
                ' InvalidCastException.
                defaultValue = CBool(HelpersLanbeVia.RadGrid.GetKeyValue(dItem, dataKeyName))
            End If
            Dim cB As New CheckBox
            cB.Checked = defaultValue
            ' The checkbox is appended after any controls already in the cell.
            ' GetActivateButtonCheckBoxValue reads it back after postback.
            dItem.Item(commandName).Controls.Add(cB)
        End If
    End Sub

    ''' <summary>
    ''' Returns 1 when a CheckBox in the cell is checked and 0 otherwise, including when the cell
    ''' has no CheckBox.
    ''' </summary>
    Public Shared Function GetActivateButtonCheckBoxValue( _
       ByVal dItem As GridDataItem, _
       ByVal setIsActive_CommandName As String) As Integer

        Dim GetActiveValue As Integer = 0
        If dItem.Item(setIsActive_CommandName) IsNot Nothing Then
            ' Every child is typed as WebControl, so a cell holding any other control type throws
            ' InvalidCastException. When several checkboxes exist, the last one wins.
            For Each wControl As WebControl In dItem.Item(setIsActive_CommandName).Controls
                If TypeOf wControl Is CheckBox Then
                    GetActiveValue = IIf(CType(wControl, CheckBox).Checked, 1, 0)
                End If
            Next
        End If
        Return GetActiveValue
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Selects which Render*Column helper RenderTableView calls; each value matches one GridColumn
    ''' constructor.
    ''' </summary>
    Public Enum ColumnType
        EditColumn
        ButtonColumn
        BoundColumn
        CheckBoxColumn
        DropDownListColumn
        DragAndDropColumn
        DateTimeColumn
        ClientDeleteColumn
        TemplateColumn
    End Enum

    ''' <summary>
    ''' Typicall column settings and columns
    ''' </summary>
    Public Structure GridColumn

        ''' <summary>
        ''' Being a structure, GridColumn also has a parameterless constructor. That constructor
        ''' runs no defaults and leaves strings as Nothing and widths as 0.
        ''' </summary>
        Public ColumnType As ColumnType
        Public ColumnName As String 'Edit, button, bound, drop down list columns
        Public CommandName As String 'Button column
        Public Visible As Boolean 'Edit, button, bound, drop down list columns
        Public HeaderText As String 'Edit, button, bound, drop down list columns
        Public Width As Integer 'Edit, button, bound, drop down list columns
        Public ButtonType As Telerik.Web.UI.GridButtonColumnType 'Edit column
        Public ImageURL As String 'Edit, Button columns
        Public ImageURLUpdate As String 'Edit
        Public ImageURLCancel As String 'Edit
        Public ButtonText As String 'Button column
        Public ButtonConfirmText As String 'Button column
        Public DataMember As String 'Drop down list column
        Public DataValueField As String 'Drop down list column
        Public DataTextField As String 'Drop down list column
        Public HAlignHeader As HorizontalAlign 'Column header text align
        Public HAlignItem As HorizontalAlign 'Column item text align
        Public DataField As String 'Column date format
        Public DataFormatString As String 'Column date format
        'Template column
        Public ItemTemplate As ITemplate
        ''' <summary>
        ''' Used only by template columns; when Nothing, RenderTemplateColumn leaves the grid's edit
        ''' template unset.
        ''' </summary>
        Public EditItemTemplate As ITemplate

        ''' <summary>
        ''' Set all default values 
        ''' </summary>
        Private Sub SetDefaultValues()

            'Header text
            If IsDBNull(HeaderText) Or HeaderText = "" Then HeaderText = "&nbsp;"
            ' An empty header became "&nbsp;" just above so the cell does not collapse.
            ' _wrapHeaderText is read when the column is built, so WrapHeaderText must be set
            ' before GridColumn values are created. With wrapping off, "First name" becomes
            ' "First&nbsp;name" and stays on one line.
            If Not _wrapHeaderText Then _
                HeaderText = Replace(HeaderText, " ", "&nbsp;")

            '############# Button images 

            'Edit
            If IsDBNull(ImageURL) Or ImageURL = "" Then
                ' An empty ImageURL takes the shared default icon name; the folder prefix is added
                ' a few lines below.
                ImageURL = _imgURLEdit
            End If

            'Update
            If IsDBNull(ImageURLUpdate) Or ImageURLUpdate = "" Then
                ' Both empty icon names take the shared defaults that exist when the value is
                ' constructed. Changing ImgURLUpdate later does not alter existing GridColumn
                ' values.
                ImageURLUpdate = _imgURLUpdate
            End If

            'Cancel
            If IsDBNull(ImageURLCancel) Or ImageURLCancel = "" Then
                ' As with the update icon, a later change to ImgURLCancel does not reach existing
                ' values.
                ImageURLCancel = _imgURLCancel
            End If

            'Generate image url
            ImageURL = _imgFolder & ImageURL
            ImageURLUpdate = _imgFolder & ImageURLUpdate
            ImageURLCancel = _imgFolder & ImageURLCancel

            ' NotSet alignments become Left, so RenderColumnCreated always applies an explicit
            ' alignment to these columns.
            If HAlignHeader = HorizontalAlign.NotSet Then
                HAlignHeader = HorizontalAlign.Left
            End If

            If HAlignItem = HorizontalAlign.NotSet Then
                HAlignItem = HorizontalAlign.Left
            End If

        End Sub

        ''' <summary>
        ''' Edit column 
        ''' </summary>
        Public Sub New( _
            ByVal _columnName As String, _
            ByVal _visible As Boolean, _
            ByVal _width As Integer, _
            ByVal _buttonType As Telerik.Web.UI.GridButtonColumnType, _
            ByVal _buttonText As String)

            ' The edit constructor takes no header text, so SetDefaultValues turns the empty
            ' header into "&nbsp;".
            ColumnType = HelpersLanbeVia.RadGrid.ColumnType.EditColumn
            ColumnName = _columnName
            Visible = _visible
            Width = _width
            ButtonType = _buttonType
            ButtonText = _buttonText

            SetDefaultValues()
        End Sub

        ''' <summary>
        ''' Button column
        ''' </summary>
        Public Sub New( _
           ByVal _columnName As String, _
           ByVal _visible As Boolean, _
           ByVal _headerText As String, _
           ByVal _width As Integer, _
           ByVal _buttonType As Telerik.Web.UI.GridButtonColumnType, _
           ByVal _buttonText As String, _
           ByVal _buttonConfirmText As String, _
           ByVal _imageURL As String)

            ColumnType = HelpersLanbeVia.RadGrid.ColumnType.ButtonColumn
            ColumnName = _columnName
            ' The column name doubles as the command name raised when the button is clicked.
            CommandName = _columnName
            Visible = _visible
            HeaderText = _headerText
            Width = _width
            ButtonType = _buttonType
            ButtonText = _buttonText
            ButtonConfirmText = _buttonConfirmText
            ImageURL = _imageURL

            ' Centre item alignment is set before SetDefaultValues, so it is kept rather than
            ' replaced by Left.
            HAlignItem = HorizontalAlign.Center
            SetDefaultValues()
        End Sub

        ''' <summary>
        ''' Bound column
        ''' </summary>
        Public Sub New( _
           ByVal _columnName As String, _
           ByVal _visible As Boolean, _
           ByVal _headerText As String, _
           ByVal _width As Integer, _
           ByVal _hAlignHeader As HorizontalAlign, _
           ByVal _hAlignItem As HorizontalAlign)

            ColumnType = HelpersLanbeVia.RadGrid.ColumnType.BoundColumn
            ColumnName = _columnName
            Visible = _visible
            HeaderText = _headerText
            Width = _width
            HAlignHeader = _hAlignHeader
            HAlignItem = _hAlignItem
            ' Alignments passed as NotSet become Left here.
            SetDefaultValues()
        End Sub


        ''' <summary>
        ''' CheckBox column
        ''' </summary>
        Public Sub New( _
            ByVal _columnName As String, _
            ByVal _visible As Boolean, _
            ByVal _headerText As String, _
            Optional ByVal _width As Integer = 1)

            ' The width defaults to 1 pixel, which RenderCheckBoxColumn uses as the header width.
            ColumnType = HelpersLanbeVia.RadGrid.ColumnType.CheckBoxColumn
            ColumnName = _columnName
            Visible = _visible
            HeaderText = _headerText
            Width = _width

            HAlignItem = HorizontalAlign.Center
            SetDefaultValues()
        End Sub

        ''' <summary>
        ''' Drop down list column
        ''' </summary>
        Public Sub New( _
           ByVal _columnName As String, _
           ByVal _visible As Boolean, _
           ByVal _headerText As String, _
           ByVal _width As Integer, _
           ByVal _dataMember As String, _
           ByVal _dataValueField As String, _
           ByVal _dataTextField As String, _
           ByVal _hAlignHeader As HorizontalAlign, _
           ByVal _hAlignItem As HorizontalAlign)

            ' DataMember, DataValueField and DataTextField drive the list shown while editing,
            ' while ColumnName binds the cell's own value.
            ColumnType = HelpersLanbeVia.RadGrid.ColumnType.DropDownListColumn
            ColumnName = _columnName
            Visible = _visible
            HeaderText = _headerText
            Width = _width
            DataMember = _dataMember
            DataValueField = _dataValueField
            DataTextField = _dataTextField
            HAlignHeader = _hAlignHeader
            HAlignItem = _hAlignItem
            SetDefaultValues()
        End Sub


        ''' <summary>
        ''' Date Time column
        ''' </summary>
        Public Sub New( _
             ByVal _columnName As String, _
             ByVal _visible As Boolean, _
             ByVal _headerText As String, _
             ByVal _dataFormatString As String, _
             ByVal _width As Integer, _
             ByVal _hAlignHeader As HorizontalAlign, _
             ByVal _hAlignItem As HorizontalAlign)

            ColumnType = HelpersLanbeVia.RadGrid.ColumnType.DateTimeColumn
            ColumnName = _columnName
            ' DataField is set to the column name, which is the value RenderDateTimeColumn ends up
            ' binding.
            DataField = _columnName
            DataFormatString = _dataFormatString
            Visible = _visible
            HeaderText = _headerText
            Width = _width
            HAlignHeader = HorizontalAlign.Center
            HAlignItem = HorizontalAlign.Center
            ' The centre alignments above are replaced by the arguments, and SetDefaultValues then
            ' turns NotSet into Left.
            HAlignHeader = _hAlignHeader
            HAlignItem = _hAlignItem
            SetDefaultValues()
        End Sub

        ''' <summary>
        ''' Client delete column
        ''' </summary>
        Public Sub New( _
           ByVal _columnsName As String, _
           ByVal _visible As Boolean, _
           ByVal _width As Integer, _
           ByVal _imageURL As String)

            ' SetDefaultValues is not called, so ImageURL stays as passed, and both alignments
            ' remain NotSet until RenderColumnCreated applies them.
            ColumnType = HelpersLanbeVia.RadGrid.ColumnType.ClientDeleteColumn
            ColumnName = _columnsName
            Visible = _visible
            ImageURL = _imageURL
            ButtonType = GridButtonColumnType.ImageButton
            Width = _width

        End Sub

        ''' <summary>
        ''' Template column
        ''' </summary>
        Public Sub New( _
           ByVal _columnName As String, _
           ByVal _visible As Boolean, _
           ByVal _headerText As String, _
           ByVal _width As Integer, _
           ByVal _itemTemplate As ITemplate, _
           ByVal _editItemTemplate As ITemplate)

            ' SetDefaultValues is not called, so HeaderText and alignments stay as passed, and no
            ' icon defaults are filled in.
            ColumnType = HelpersLanbeVia.RadGrid.ColumnType.TemplateColumn

            ColumnName = _columnName
            Visible = _visible
            HeaderText = _headerText
            Width = _width
            ItemTemplate = _itemTemplate
            EditItemTemplate = _editItemTemplate

        End Sub
    End Structure
End Class
