' Stand-in for the Telerik.Web.UI control suite, which no package registry serves. It holds only the
' types and members that HelpersLanbeVia.RadGrid calls, and keeps what is set on them; it renders
' nothing.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Telerik.Web.UI

    Public Enum GridButtonColumnType
        LinkButton
        PushButton
        ImageButton
    End Enum

    Public Enum GridConfirmDialogType
        Classic
        RadWindow
    End Enum

    Public Enum GridDropDownColumnControlType
        RadComboBox
        DropDownList
    End Enum

    Public Enum GridDateTimeColumnPickerType
        None
        DatePicker
        DateTimePicker
        TimePicker
    End Enum

    Public Class RadGrid
        Inherits WebControl
        Public Property AutoGenerateColumns As Boolean = True
        Public Property EnableEmbeddedSkins As Boolean = True
        Public Property Skin As String = ""
        Public ReadOnly Property MasterTableView As New GridTableView
        Public ReadOnly Property ClientSettings As New GridClientSettings
    End Class

    Public Class GridClientSettings
        Public ReadOnly Property Scrolling As New GridScrolling
    End Class

    Public Class GridScrolling
        Public Property AllowScroll As Boolean
        Public Property SaveScrollPosition As Boolean
        Public Property UseStaticHeaders As Boolean
        Public Property ScrollHeight As Unit
    End Class

    Public Class GridTableView
        Inherits WebControl
        Public ReadOnly Property Columns As New GridColumnCollection
        ''' <summary>The keys of each row, by item index, as a Hashtable of DataKeyNames to values.</summary>
        Public ReadOnly Property DataKeyValues As New List(Of Hashtable)
    End Class

    Public Class GridColumnCollection
        Inherits List(Of GridColumn)

        Public Function FindByUniqueNameSafe(ByVal uniqueName As String) As GridColumn
            Return Find(Function(c) c.UniqueName = uniqueName)
        End Function
    End Class

    Public MustInherit Class GridColumn
        Public Property UniqueName As String = ""
        Public Property HeaderText As String = ""
        Public Property Visible As Boolean = True
        Public ReadOnly Property HeaderStyle As New TableItemStyle
        Public ReadOnly Property ItemStyle As New TableItemStyle
    End Class

    Public Class GridEditCommandColumn
        Inherits GridColumn
        Public Property ButtonType As GridButtonColumnType
        Public Property EditText As String
        Public Property EditImageUrl As String
        Public Property InsertImageUrl As String
        Public Property UpdateImageUrl As String
        Public Property CancelImageUrl As String
    End Class

    Public Class GridButtonColumn
        Inherits GridColumn
        Public Property CommandName As String
        Public Property Text As String
        Public Property ButtonType As GridButtonColumnType
        Public Property ImageUrl As String
        Public Property ConfirmText As String
        Public Property ConfirmDialogType As GridConfirmDialogType
        Public Property ConfirmDialogHeight As Unit
        Public Property ConfirmDialogWidth As Unit
    End Class

    Public Class GridBoundColumn
        Inherits GridColumn
        Public Property DataField As String
    End Class

    Public Class GridCheckBoxColumn
        Inherits GridBoundColumn
    End Class

    Public Class GridDropDownColumn
        Inherits GridBoundColumn
        Public Property ListDataMember As String
        Public Property ListValueField As String
        Public Property ListTextField As String
        Public Property DropDownControlType As GridDropDownColumnControlType
    End Class

    Public Class GridDragDropColumn
        Inherits GridColumn
    End Class

    Public Class GridDateTimeColumn
        Inherits GridBoundColumn
        Public Property DataFormatString As String
        Public Property PickerType As GridDateTimeColumnPickerType
        Public Property MinDate As Date
    End Class

    Public Class GridClientDeleteColumn
        Inherits GridColumn
        Public Property ButtonType As GridButtonColumnType
        Public Property ImageUrl As String
    End Class

    Public Class GridTemplateColumn
        Inherits GridBoundColumn
        Public Property ItemTemplate As ITemplate
        Public Property EditItemTemplate As ITemplate
    End Class

    ''' <summary>A row of a table view: one cell per column of its owner, in column order.</summary>
    Public Class GridItem
        Inherits TableRow
        Public ReadOnly Property OwnerTableView As GridTableView
        Public ReadOnly Property ItemIndex As Integer
        Public Property IsInEditMode As Boolean

        Public Sub New(ByVal ownerTableView As GridTableView, ByVal itemIndex As Integer)
            Me.OwnerTableView = ownerTableView
            Me.ItemIndex = itemIndex
            For Each c As GridColumn In ownerTableView.Columns
                Cells.Add(New TableCell)
            Next
        End Sub
    End Class

    Public Class GridDataItem
        Inherits GridItem

        Public Sub New(ByVal ownerTableView As GridTableView, ByVal itemIndex As Integer)
            MyBase.New(ownerTableView, itemIndex)
        End Sub

        ''' <summary>The cell of the column with this UniqueName, or Nothing.</summary>
        Default Public Overloads ReadOnly Property Item(ByVal columnUniqueName As String) As TableCell
            Get
                Dim i As Integer = OwnerTableView.Columns.FindIndex(Function(c) c.UniqueName = columnUniqueName)
                ' A name that matches no column gives Nothing in this stub. Telerik's GridDataItem
                ' indexer throws instead; there only FindByUniqueNameSafe returns Nothing for a
                ' missing name.
                If i < 0 Then Return Nothing
                Return Cells(i)
            End Get
        End Property
    End Class

    Public Class GridEditFormItem
        Inherits GridItem

        Public Sub New(ByVal ownerTableView As GridTableView, ByVal itemIndex As Integer)
            MyBase.New(ownerTableView, itemIndex)
        End Sub
    End Class

    Public Class GridCommandItem
        Inherits GridItem

        Public Sub New(ByVal ownerTableView As GridTableView)
            MyBase.New(ownerTableView, -1)
        End Sub
    End Class

    Public Class RadAjaxLoadingPanel
        Inherits Control
    End Class

    Public Class AjaxSetting
        Public Property AjaxControl As Control
        Public Property UpdatedControl As Control
        Public Property LoadingPanel As RadAjaxLoadingPanel
    End Class

    Public Class AjaxSettingsCollection
        Inherits List(Of AjaxSetting)

        Public Sub AddAjaxSetting(ByVal ajaxifiedControl As Control, ByVal updatedControl As Control, ByVal loadingPanel As RadAjaxLoadingPanel)
            Add(New AjaxSetting With {.AjaxControl = ajaxifiedControl, .UpdatedControl = updatedControl, .LoadingPanel = loadingPanel})
        End Sub
    End Class

    Public Class RadAjaxManager
        Inherits Control
        Public ReadOnly Property AjaxSettings As New AjaxSettingsCollection
    End Class

End Namespace
