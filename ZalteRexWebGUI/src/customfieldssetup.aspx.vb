' Administers custom field definitions for the entity kind chosen in ddlEntity: it lists them in a
' sortable, paged grid, adds new ones, and renames or deletes existing ones. The definitions table
' is fetched lazily once per request. Every handler that changes data sets the cache to Nothing,
' so the PreRender handler, which runs after the event handlers, reloads it, applies the sort kept
' in ViewState and rebinds the grid. Grid rows are located by DataSetIndex into the sorted view,
' so the same sort is applied before commands are handled.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Web.Security
Imports Solvetix.Core.Metadata

Partial Public Class CustomFieldsSetup
    Inherits ZalteRex.Common.LocalizedPage

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Request-scoped cache; setting it to Nothing forces the next FieldsTable read to reload for
    ''' the currently selected entity kind.
    ''' </summary>
    Dim _fldsTable As DataTable
    Private ReadOnly Property FieldsTable() As DataTable
        Get
            If _fldsTable Is Nothing Then
                ' The selected entity value is read on first access, so after a postback from
                ' ddlEntity the grid shows the new kind's fields without any code in its change
                ' handler.
                _fldsTable = Solvetix.Core.Metadata.MDService.RequestFieldsList(CInt(ddlEntity.SelectedValue))
            End If
            Return _fldsTable
        End Get
    End Property

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim e1 As Entity.EntityEnum
        ' Both lists are filled on the first request only; on postbacks their items and selection
        ' come back from view state.
        If Not IsPostBack Then
            For Each e1 In System.Enum.GetValues(GetType(Entity.EntityEnum))
                ' The item text is an {ENT_...} key built from the upper-cased enum name. The
                ' value is the enum's number as a string, which later CType and CInt calls turn
                ' back into the enum.
                ddlEntity.Items.Add(New ListItem("{ENT_" & e1.ToString.ToUpper & "}", CStr(e1)))
            Next
            FillTypesList(ddlType)
        End If

        ' Assigned on every request, including postbacks, so the pager is linked to the grid
        ' before postback events run.
        RichGridPagersFields.GridSource = dgFields
    End Sub

    Private Sub BindFieldsList()

        dgFields.DataSource = FieldsTable.DefaultView
        dgFields.DataBind()

        RichGridPagersFields.Bind()
    End Sub

    Private Sub FillTypesList(ByVal ddl As DropDownList)
        Dim e1 As Solvetix.Core.Metadata.DataTypeEnum

        For Each e1 In System.Enum.GetValues(GetType(Solvetix.Core.Metadata.DataTypeEnum))
            ddl.Items.Add(New ListItem("{FTYPE_" & e1.ToString.ToUpper & "}", CStr(e1)))
        Next
    End Sub

    Private Sub btnFieldAdd_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnFieldAdd.Click
        Dim row As DataRow

        ' A name made only of spaces counts as missing.
        cvFieldNameRequired.IsValid = Not (tbName.Text.Trim = "")

        cvDuplicateFieldName.IsValid = True
        ' The match against existing display names ignores case, so "cost" collides with "Cost".
        ' On a collision the method returns at once, which keeps the typed name in the box and
        ' leaves the cache intact.
        For Each row In FieldsTable.Rows
            If tbName.Text.ToUpper = row.Item("DisplayName").ToString.ToUpper Then
                cvDuplicateFieldName.IsValid = False
                Return
            End If
        Next

        ' The And evaluates both validators; a missing name skips the service call but still falls
        ' through to the reset below.
        If cvDuplicateFieldName.IsValid And cvFieldNameRequired.IsValid Then
            Try
                cvOperationError.IsValid = True

                CustomFieldsService.AddNew(CType(ddlEntity.SelectedValue, Entity.EntityEnum), tbName.Text, CType(ddlType.SelectedValue, DataTypeEnum))
            Catch ex As Solvetix.Core.Metadata.MDServiceException
                cvOperationError.IsValid = False
                cvOperationError.ErrorMessage = ex.Message
            End Try
        End If

        ' to make sure the fields list will be taken again from database
        _fldsTable = Nothing

        ' The box is cleared whether the add succeeded or failed, but not after a duplicate.
        tbName.Text = ""
    End Sub

    Private Sub dgFields_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgFields.ItemCreated
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' Relies on the delete button being the fourth child control of the third cell in the
            ' item template; changing that layout makes this cast fail.
            Dim btnDel As ImageButton = CType(CType(e.Item.Cells(2), Control).Controls(3), ImageButton)
            ' When the user declines the confirm prompt, the script returns false and the click
            ' does not post back.
            btnDel.Attributes.Add("onclick", "return confirm('" & ZalteRex.Common.Configuration.ResourceProvider.GetResourceString("msgDelCustomField") & "');")
        End If
    End Sub

    Private Sub dgFields_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgFields.ItemCommand
        Dim dg As DataGrid = CType(source, DataGrid)
        ' Applying the sort first makes the view order match the order the grid was bound in, so
        ' DataSetIndex points at the clicked row.
        Me.SetDefaultSorting()
        Select Case e.CommandName

            ' Edit and Cancel only move the edit row; the rebind in the PreRender handler shows
            ' the change.
            Case "Edit"
                dg.EditItemIndex = e.Item.ItemIndex

            Case "Cancel"
                dg.EditItemIndex = -1

            Case "Delete"
                ' DataSetIndex counts across pages into the bound view; indexes past the end of
                ' the current table are skipped.
                If e.Item.DataSetIndex < FieldsTable.Rows.Count Then
                    Try
                        cvOperationError.IsValid = True
                        CustomFieldsService.Delete(CInt(FieldsTable.DefaultView.Item(e.Item.DataSetIndex).Item("FieldID")))
                        'to be sure that the list will be updated
                        _fldsTable = Nothing
                    Catch ex As Solvetix.Core.Metadata.MDServiceException
                        cvOperationError.IsValid = False
                    End Try
                End If

            Case "Update"
                ' The name is cleaned by TTSecurity.CleanStringRegex before both checks and the
                ' update, so validation sees the same text that is stored.
                Dim fieldName As String = TTSecurity.CleanStringRegex(CType(e.Item.FindControl("tbEdName"), TextBox).Text)
                If fieldName.Trim = "" Then
                    CType(e.Item.FindControl("rfvEdName"), RequiredFieldValidator).IsValid = False
                    Return
                End If
                Dim row As DataRow
                For Each row In FieldsTable.Rows
                    ' The edited row is excluded, so changing only the case of its own name, such
                    ' as "Cost" to "COST", passes.
                    If row.Item("DisplayName").ToString.ToUpper = fieldName.ToUpper And Not row Is FieldsTable.DefaultView.Item(e.Item.DataSetIndex).Row Then
                        CType(e.Item.FindControl("cvEdDuplicateFieldName"), CustomValidator).IsValid = False
                        Return
                    End If
                Next

                Try
                    CustomFieldsService.Update(CInt(FieldsTable.DefaultView.Item(e.Item.DataSetIndex).Item("FieldID")), fieldName)
                Catch ex As Solvetix.Core.Metadata.MDServiceException
                    cvOperationError.IsValid = False
                End Try
                ' The edit row is closed even when the service reports an error, in which case the
                ' error validator is marked invalid.
                dg.EditItemIndex = -1
                'to be sure that the list will be updated
                _fldsTable = Nothing

        End Select
    End Sub

    Private Sub ddlEntity_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlEntity.SelectedIndexChanged

    End Sub

    Private Sub Page_PreRender1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Runs after all event handlers, so the grid is rebound once per request from a fresh or
        ' reloaded table with the stored sort.
        Me.SetDefaultSorting()
        Me.BindFieldsList()
    End Sub

    ''' <summary>
    ''' Called with the SortAscending property: Visual Basic passes a property ByRef by copying the
    ''' result back through its setter, so the new direction lands in ViewState. Any value other
    ''' than "ASC" becomes "ASC".
    ''' </summary>
    Private Sub ReverseDirection(ByRef dir As Object)
        If dir = "ASC" Then
            dir = "DESC"
        Else
            dir = "ASC"
        End If
    End Sub

    Public Property SortAscending() As String
        Get
            ' Defaults to ascending and writes that default into ViewState on the first read.
            Dim state As Object = ViewState("SortAscending")
            If state Is Nothing Then
                ViewState("SortAscending") = "ASC"
                Return "ASC"
            End If
            Return CStr(state)
        End Get
        Set(ByVal Value As String)
            ViewState("SortAscending") = Value
        End Set
    End Property

    Public Property SortField() As String
        Get
            ' Defaults to sorting by DisplayName until a column header is clicked.
            Dim state As Object = ViewState("SortField")
            If state Is Nothing Then
                ViewState("SortField") = "DisplayName"
                Return "DisplayName"
            End If
            Return CStr(state)
        End Get
        Set(ByVal Value As String)
            ViewState("SortField") = Value
        End Set
    End Property


    Private Sub SetDefaultSorting()
        FieldsTable.DefaultView.Sort = SortField + " " + SortAscending
    End Sub

    ''' <summary>
    ''' Clicking the current column flips its direction, so "DisplayName ASC" becomes "DisplayName
    ''' DESC". A new column starts ascending because clearing SortAscending makes its getter fall
    ''' back to "ASC".
    ''' </summary>
    Protected Sub Sort_dgFields(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgFields.SortCommand
        If e.SortExpression = SortField Then
            ReverseDirection(SortAscending)
        Else
            SortField = e.SortExpression
            SortAscending = Nothing
        End If
        FieldsTable.DefaultView.Sort = SortField + " " + SortAscending

        ' The PreRender handler repeats this bind with the same sort.
        dgFields.DataSource = FieldsTable.DefaultView
        dgFields.DataBind()
    End Sub

End Class
