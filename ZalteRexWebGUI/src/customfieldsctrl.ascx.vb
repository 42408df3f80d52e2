' Renders one editor per custom field defined for a project or task and writes the edited values
' back onto an entity. The host calls InitCtrl first to set the entity kind and record id. The
' field definitions are then loaded once per request and sorted by DataType, and ItemDataBound
' fills each grid row from the stored values. SaveFields later walks the same sorted view row by
' row and reads the matching grid item, so both must see the same order. When no fields exist, the
' control hides itself on load.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations

Partial Public Class CustomFieldsCtrl
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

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
    ''' Set only by InitCtrl; an _id of 0 means there is no stored record, so every editor starts
    ''' empty.
    ''' </summary>
    Dim _entity As Entity.EntityEnum
    Dim _id As Integer

    ''' <summary>
    ''' Must run before anything reads FieldsTable, because the table is cached on first access for
    ''' whatever _entity holds at that moment.
    ''' </summary>
    Public Sub InitCtrl(ByVal entity As Entity.EntityEnum, ByVal id As Integer)
        _entity = entity
        _id = id
        ' Sorting by DataType fixes the row order that SaveFields relies on when it matches view
        ' rows to grid items by index.
        FieldsTable.DefaultView.Sort = "DataType"
        dgFields.DataSource = FieldsTable
    End Sub

    Dim _fldsTable As DataTable
    Private ReadOnly Property FieldsTable() As DataTable
        Get
            ' Loaded once per control instance and never reset here, so there is at most one
            ' metadata request per page request.
            If _fldsTable Is Nothing Then
                _fldsTable = Solvetix.Core.Metadata.MDService.RequestFieldsList(_entity)
            End If
            Return _fldsTable
        End Get
    End Property

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        If FieldsTable.Rows.Count = 0 Then
            Visible = False
            Return
        End If
    End Sub

    Private Sub BindFieldList()
        dgFields.DataBind()
        dgFields.DataSource = Nothing
    End Sub

    ''' <summary>
    ''' Each read performs a fresh Find for _id; entity kinds other than Project and Task reach the
    ''' end of the getter and yield Nothing.
    ''' </summary>
    Private ReadOnly Property EntityObject() As Entity
        Get
            Select Case _entity
                Case Entity.EntityEnum.Project
                    Return ProjectService.Mapper.Find(_id)
                Case Entity.EntityEnum.Task
                    Return TaskService.Mapper.Find(_id)
            End Select
        End Get
    End Property

    Private Sub dgFields_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgFields.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim dv As DataRowView = CType(e.Item.DataItem, DataRowView)

            Dim i As Integer = 0
            Dim fieldValue As Object

            ' A new record has nothing stored, so the lookup is skipped; otherwise EntityObject is
            ' fetched again for every row.
            If _id = 0 Then
                fieldValue = DBNull.Value
            Else
                fieldValue = EntityObject.CustomFieldByName(CStr(dv("FieldName")))
            End If

            ' Folding Nothing into DBNull lets each branch below test a single empty marker.
            If fieldValue Is Nothing Then fieldValue = DBNull.Value

            ' Each branch makes only its own editor visible; a data type not listed here leaves
            ' the row with none shown by this code.
            Select Case CType(dv("DataType"), Solvetix.Core.Metadata.DataTypeEnum)
                Case Solvetix.Core.Metadata.DataTypeEnum.Text
                    i = 1
                    CType(e.Item.FindControl("textBoxString"), TextBox).Text = CStr(IIf(fieldValue Is DBNull.Value, "", fieldValue.ToString))
                    CType(e.Item.FindControl("textBoxString"), TextBox).Visible = True
                Case Solvetix.Core.Metadata.DataTypeEnum.Number
                    i = 2
                    CType(e.Item.FindControl("textBoxDecimal"), TextBox).Text = CStr(IIf(fieldValue Is DBNull.Value, "", fieldValue.ToString))
                    CType(e.Item.FindControl("rvalDecimal"), RangeValidator).Enabled = True
                    CType(e.Item.FindControl("rvalDecimal"), RangeValidator).Visible = True
                    CType(e.Item.FindControl("textBoxDecimal"), TextBox).Visible = True
                Case Solvetix.Core.Metadata.DataTypeEnum.DateTime
                    i = 3
                    ' Stored dates reach the calendar as a short date string in the current
                    ' culture; empty values become an empty string.
                    If fieldValue Is DBNull.Value Then fieldValue = "" Else fieldValue = (CDate(fieldValue)).ToShortDateString
                    CType(e.Item.FindControl("jsdpDate"), JSCalendar.JSCalendarControl).Date = fieldValue
                    CType(e.Item.FindControl("jsdpDate"), JSCalendar.JSCalendarControl).Visible = True
                Case Solvetix.Core.Metadata.DataTypeEnum.Bool
                    i = 4
                    ' CBool parses the value's text, so a stored True renders checked; only
                    ' boolean rows hide the display-name label.
                    CType(e.Item.FindControl("chbBoolean"), CheckBox).Checked = CBool(IIf(fieldValue Is DBNull.Value, False, fieldValue.ToString))
                    CType(e.Item.FindControl("DisplayNameField"), System.Web.UI.WebControls.Label).Visible = False
                    CType(e.Item.FindControl("chbBoolean"), CheckBox).Visible = True
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Grid item i must belong to view row i, which holds while the grid was bound from this same
    ''' DataType-sorted view.
    ''' </summary>
    Public Sub SaveFields(ByVal obj As Entity)
        Dim i As Integer
        Dim dv As DataRowView
        For i = 0 To FieldsTable.DefaultView.Count - 1
            dv = FieldsTable.DefaultView.Item(i)
            Select Case CType(dv.Item("DataType"), Solvetix.Core.Metadata.DataTypeEnum)
                Case Solvetix.Core.Metadata.DataTypeEnum.Text
                    ' Text is stored as typed, so an empty box stores an empty string rather than
                    ' DBNull.
                    obj.CustomFieldByName(CStr(dv.Item("FieldName"))) = CType(dgFields.Items(i).FindControl("textBoxString"), TextBox).Text
                Case Solvetix.Core.Metadata.DataTypeEnum.Number
                    ' Unparseable or out-of-range input, such as an empty box or "abc", clears the
                    ' field to DBNull instead of failing the save.
                    Try
                        obj.CustomFieldByName(CStr(dv.Item("FieldName"))) = Decimal.Parse(CType(dgFields.Items(i).FindControl("textBoxDecimal"), TextBox).Text)
                    Catch ex As FormatException
                        obj.CustomFieldByName(CStr(dv.Item("FieldName"))) = DBNull.Value
                    Catch ex As OverflowException
                        obj.CustomFieldByName(CStr(dv.Item("FieldName"))) = DBNull.Value
                    End Try

                Case Solvetix.Core.Metadata.DataTypeEnum.DateTime
                    ' A calendar value that Date.Parse rejects with FormatException is stored as
                    ' DBNull.
                    Try
                        obj.CustomFieldByName(CStr(dv.Item("FieldName"))) = Date.Parse(CType(dgFields.Items(i).FindControl("jsdpDate"), JSCalendar.JSCalendarControl).Date)
                    Catch ex As FormatException
                        obj.CustomFieldByName(CStr(dv.Item("FieldName"))) = DBNull.Value
                    End Try
                Case Solvetix.Core.Metadata.DataTypeEnum.Bool
                    obj.CustomFieldByName(CStr(dv.Item("FieldName"))) = CType(dgFields.Items(i).FindControl("chbBoolean"), CheckBox).Checked
            End Select
        Next
    End Sub

End Class
