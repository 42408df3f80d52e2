Option Strict Off
Option Explicit On

Imports System.Web.UI.WebControls
Imports ZalteRex.Common
Imports ZalteRex.Web.Common
Imports ReportGenerator.Operations
Imports ReportGenerator.Entities

''' <summary>
''' Edits one report template: a first request loads or creates it, and it is kept in session across
''' postbacks. The user picks a datasource, sets display options for each field in a grid, then
''' saves, runs, deletes or leaves.
''' </summary>
Public Class CustomReportEdit
    Inherits LocalizedPage

    Protected WithEvents buttonSaveAndClose_1 As SharedControls.MyImageButton
    Protected WithEvents buttonSaveAndClose_2 As SharedControls.MyImageButton
    Protected WithEvents buttonSaveAndRun_1 As SharedControls.MyImageButton
    Protected WithEvents buttonSaveAndRun_2 As SharedControls.MyImageButton
    Protected WithEvents buttonApply_1 As SharedControls.MyImageButton
    Protected WithEvents buttonApply_2 As SharedControls.MyImageButton
    Protected WithEvents buttonCancel_1 As SharedControls.MyImageButton
    Protected WithEvents buttonCancel_2 As SharedControls.MyImageButton
    Protected WithEvents buttonDelete_1 As SharedControls.MyImageButton
    Protected WithEvents buttonDelete_2 As SharedControls.MyImageButton
    Protected WithEvents buttonSelectDataSource As SharedControls.MyImageButton
    Protected WithEvents textBoxReportTitle As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents listBoxDataSource As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents gridFields As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents ValidationSummary As Global.System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents rfvTitle As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents trGridFields As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trSelection As Global.System.Web.UI.HtmlControls.HtmlTableRow

    Private designerPlaceholderDeclaration As System.Object

	''' <summary>
	''' Fallback sort order for a row whose stored SortOrder is not in its sort list. It starts at 1
	''' on each request and rises by one for every data row bound in GridFields_ItemDataBound, so
	''' the Nth bound row falls back to N.
	''' </summary>
	Private _defsortord As Integer = 1
    ''' <summary>
    ''' Per-request copy of the session field list, filled the first time the CurrentFieldList
    ''' getter runs.
    ''' </summary>
    Private _currentFieldList As EntityCollection

  Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This call is required by the ASP.NET Web Form Designer.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The template being edited, kept in session so it survives postbacks. Page_Load sets it only
    ''' on the first request, so every postback works on that same instance.
    ''' </summary>
    Private Property CurrentTemplate() As Template
        Get
            Return CType(Session("CurrentTemplate"), Template)
        End Get
        Set(ByVal Value As Template)
            Session("CurrentTemplate") = Value
        End Set
    End Property

    ''' <summary>
    ''' The list the grid was last bound to, kept in session so DoSaveFields can map each grid row
    ''' back to its entity by ItemIndex on a later postback. The getter reads session once per
    ''' request and returns the cached reference after that.
    ''' </summary>
    Private Property CurrentFieldList() As EntityCollection
        Get
            If _currentFieldList Is Nothing Then
                _currentFieldList = CType(Session("CurrentTemplateFieldList"), EntityCollection)
            End If
            Return _currentFieldList
        End Get
        Set(ByVal Value As EntityCollection)
            Session("CurrentTemplateFieldList") = Value
        End Set
    End Property

    ''' <summary>
    ''' On the first request, a missing id query parameter means a new, unsaved template. Otherwise
    ''' the id is converted with Convert.ToInt32, so an id that is not a number throws before
    ''' anything is bound.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            ' Check the request for the id parameter or its absence
            If (Request("id") Is Nothing) Then
                ' In such case we create a new object
                CurrentTemplate = CType(TemplateService.Mapper.CreateObject(), Template)
            Else
                ' We load the object in question from the database
                CurrentTemplate = CType(TemplateService.Mapper.Find(System.Convert.ToInt32(Request("id"))), Template)
            End If

            ' The order matters: the datasource list must be filled before BindTemplateData
            ' selects the template's datasource in it.
            BindDatasourceList()
            BindTemplateData()
            BindFieldList()
        End If
    End Sub

    ''' <summary>
    ''' Runs on every request after the click handlers, so the button states reflect changes made
    ''' during the postback, such as a datasource chosen in ButtonSelectDataSource_Click.
    ''' </summary>
    Private Sub Page_PreRender1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' All six save buttons depend only on a datasource being set, so a DatasourceID of 0
        ' disables them all. Delete needs a nonzero TemplateID.
        buttonApply_1.Enabled = (CurrentTemplate.DatasourceID <> 0)
        buttonApply_2.Enabled = buttonApply_1.Enabled
        buttonSaveAndRun_1.Enabled = buttonApply_1.Enabled
        buttonSaveAndRun_2.Enabled = buttonApply_1.Enabled
        buttonSaveAndClose_1.Enabled = buttonApply_1.Enabled
        buttonSaveAndClose_2.Enabled = buttonApply_1.Enabled
        buttonDelete_1.Enabled = (CurrentTemplate.TemplateID <> 0)
        buttonDelete_2.Enabled = buttonDelete_1.Enabled
        ' The browser asks for confirmation, and a false answer from confirm stops the postback.
        buttonDelete_1.Attributes.Add("onclick", "return confirm('" & RM.GetResourceString("msgDelReport") & "');")
        buttonDelete_2.Attributes.Add("onclick", "return confirm('" & RM.GetResourceString("msgDelReport") & "');")

        ' This add confirmation only if there is datasource assigned for the template
        If (CurrentTemplate.DatasourceID <> 0) Then
            ' Warns only when an existing datasource would be replaced, because choosing a
            ' datasource deletes the template's stored fields.
            buttonSelectDataSource.Attributes.Add("onclick", "return confirm('" & RM.GetResourceString("msgChangeReportDatasource") & "');")
        End If

        ' Add a js call for handeling the combos role
        pageBody.Attributes.Add("onload", "DDLInit();")
    End Sub

    ''' <summary>
    ''' Fills the list box with every datasource, using its name as the text and its DatasourceID as
    ''' the value, so the value can be matched against CurrentTemplate.DatasourceID.
    ''' </summary>
    Private Sub BindDatasourceList()
        Dim datasources As EntityCollection
        datasources = CType(DatasourceService.Mapper.GetList(), EntityCollection)
        listBoxDataSource.Items.Clear()

        Dim item As Datasource
        For Each item In datasources
            listBoxDataSource.Items.Add(New ListItem(item.Name, CStr(item.DatasourceID)))
        Next
    End Sub

    ''' <summary>
    ''' Only a template with a nonzero ID gets its datasource and title shown; a new template leaves
    ''' both untouched.
    ''' </summary>
    Private Sub BindTemplateData()
        If (CurrentTemplate.ID <> 0) Then
            listBoxDataSource.SelectedValue = CStr(CurrentTemplate.DatasourceID)
            textBoxReportTitle.Text = CurrentTemplate.Name
        End If
    End Sub

    ''' <summary>
    ''' Builds the grid rows: first the template's own fields, then one new TemplateField for each
    ''' datasource field that the template lacks. The result is stored as CurrentFieldList so that
    ''' saving can find each row's entity.
    ''' </summary>
    Private Sub BindFieldList()
        If Not (CurrentTemplate Is Nothing) Then
            Dim currentFieldsColl As EntityCollection = CurrentTemplate.Fields
            Dim newFieldsColl As New EntityCollection()
            Dim templField As ReportGenerator.Entities.TemplateField
            Dim datasrcField As DatasourceField
            ' Add already existing fields to the collection
            For Each templField In currentFieldsColl
                ' Contains uses the collection's equality rule, so a field equal to one already
                ' added is shown once.
                If Not (newFieldsColl.Contains(templField)) Then
                    newFieldsColl.Add(templField)
                End If
            Next

            '' We check each datasource field if it's included in the template
            '' If it's not inclided in the template we add it
            Dim sortIndex As Integer = 1
            ' Without a datasource, only the fields the template already has are listed.
            If Not (CurrentTemplate.Datasource Is Nothing) Then
                For Each datasrcField In CurrentTemplate.Datasource.Fields()
                    Dim found As Boolean = False
                    ' Check if the field alredy exists in th etemplate
                    Dim i As ReportGenerator.Entities.TemplateField
                    For Each i In CurrentTemplate.Fields
                        ' A datasource field counts as present when some template field has the
                        ' same DatasourceFieldID.
                        If (i.DatasourceFieldID = datasrcField.DatasourceFieldID) Then
                            found = True
                            Exit For
                        End If
                    Next

                    ' If it doesn't, add it to the collection
                    If Not found Then
                        ' The new field is built from the datasource field and tied to the current
                        ' template's id, which is 0 for a template not yet saved.
                        Dim newField As New ReportGenerator.Entities.TemplateField(datasrcField)
                        newField.TemplateID = CurrentTemplate.TemplateID
                        If Not (newFieldsColl.Contains(newField)) Then
                            newFieldsColl.Add(newField)
                        End If
                        ' sortIndex is the 1-based position of the datasource field and counts
                        ' every field, including ones already present. With datasource fields A, B
                        ' and C where only B is in the template, new fields A and C get sort
                        ' orders 1 and 3.
                        newField.SortOrder = sortIndex
                        newField.SortDirection = SortDirectionEnum.Asc
                    End If
                    sortIndex = sortIndex + 1
                Next
            End If

            '' Set the datasource and bind the grid
            gridFields.DataSource = newFieldsColl
            ' Stored in the same order the grid is bound, so DoSaveFields can index this list by
            ' each row's ItemIndex.
            CurrentFieldList = newFieldsColl
            gridFields.DataBind()
        End If

        ' Sits outside the null check, so the grid is hidden both when there is no template and
        ' when there are no rows.
        gridFields.Visible = (gridFields.Items.Count <> 0)
    End Sub

    ''' <summary>
    ''' Runs when each data row is created, which comes before ItemDataBound, so the three lists in
    ''' the last cell are filled before GridFields_ItemDataBound selects values in them.
    ''' </summary>
    Private Sub gridFields_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridFields.ItemCreated
        'Create and fill the filter types selection list    
        If ((e.Item.ItemType = ListItemType.Item) Or (e.Item.ItemType = ListItemType.AlternatingItem)) Then
            Dim ddl As DropDownList = CType(e.Item.Cells(e.Item.Cells.Count - 1).FindControl("listSortOrder"), DropDownList)
            ddl.Items.Clear()

            Dim index As Integer
            ' The sort choices run from 1 to the datasource's field count; for example, 5 fields
            ' give the items "1" to "5". This matches the range BindFieldList gives to new fields.
            For index = 1 To CurrentTemplate.Datasource.Fields.Count
                ddl.Items.Add(CStr(index))
            Next

            Dim field As ReportGenerator.Entities.TemplateField = CType(e.Item.DataItem, ReportGenerator.Entities.TemplateField)
            ddl = CType(e.Item.Cells(e.Item.Cells.Count - 1).FindControl("listDefFilterType"), DropDownList)
            ddl.Items.Clear()
            Dim dftsArr() As DefaultFilterTypeEnum
            ' Only the filter types allowed for this field are offered. Each text comes from the
            ' resource key "DFT_" plus the enum member name, and each value is the enum's number,
            ' which DoSaveFields turns back with CInt.
            dftsArr = ReportGenerator.Operations.TemplateService.GetAllowedDefFilterTypes(field)
            Dim dft As DefaultFilterTypeEnum
            Dim i As Integer
            For i = 0 To dftsArr.Length - 1
                dft = dftsArr(i)
                ddl.Items.Add(New ListItem(Configuration.ResourceProvider.GetResourceString("DFT_" & System.Enum.GetName(GetType(DefaultFilterTypeEnum), dft)), CStr(dft)))
            Next

            ddl = CType(e.Item.Cells(e.Item.Cells.Count - 1).FindControl("listAlign"), DropDownList)
            ddl.Items.Clear()
            Dim alignment As AlignmentEnum
            ' Every AlignmentEnum member is listed, with text from the "Align_" resource keys and
            ' the numeric member as the value.
            For Each alignment In System.Enum.GetValues(GetType(AlignmentEnum))
                ddl.Items.Add(New ListItem(Configuration.ResourceProvider.GetResourceString("Align_" & System.Enum.GetName(GetType(AlignmentEnum), alignment)), CStr(alignment)))
            Next
        End If
    End Sub

   ''' <summary>
   ''' Selects each row's stored font, size, sort order and filter type in its lists. A stored value
   ''' missing from a list raises ArgumentOutOfRangeException, which is caught so that a fallback is
   ''' chosen instead.
   ''' </summary>
   Private Sub GridFields_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridFields.ItemDataBound
        'Create and fill the filter types selection list    
        If ((e.Item.ItemType = ListItemType.Item) Or (e.Item.ItemType = ListItemType.AlternatingItem)) Then
            Dim field As ReportGenerator.Entities.TemplateField = CType(e.Item.DataItem, ReportGenerator.Entities.TemplateField)
            Dim ddl As DropDownList


            ddl = CType(e.Item.FindControl("listFontName"), DropDownList)
            Try
                ddl.SelectedValue = field.FontName
            Catch ex As ArgumentOutOfRangeException
                ' An unknown font name falls back to the first entry.
                ddl.SelectedIndex = 0
            End Try
            ddl = CType(e.Item.FindControl("listFontSize"), DropDownList)
            Try
                ddl.SelectedValue = CStr(field.FontSize)
            Catch ex As ArgumentOutOfRangeException
                ' An unlisted size falls back to the entry whose value is 0.
                ddl.SelectedValue = CStr(0)
            End Try
            ddl = CType(e.Item.FindControl("listSortOrder"), DropDownList)
            'SOME BAD HACK CODE
            Try
                ddl.SelectedValue = CStr(field.SortOrder)
            Catch ex As ArgumentOutOfRangeException
                ' For example, the third data row with an unlisted sort order selects "3".
                ddl.SelectedValue = CStr(_defsortord)
            End Try

            ' Raised for every data row, whether or not the fallback was used, so it follows the
            ' row's position.
            _defsortord += 1
            ' This onchange event will permit to create the additional columns
            ddl.Attributes.Add("onchange", "DDLOnChange('" & ddl.ClientID.Replace(":", "_") & "')")

            ddl = CType(e.Item.FindControl("listDefFilterType"), DropDownList)
            Try
                ddl.SelectedValue = CStr(field.DefaultFilterType)
            Catch ex As ArgumentOutOfRangeException
                ddl.SelectedValue = CStr(0)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Deletes each stored field of the template, then takes the new DatasourceID and rebuilds the
    ''' grid from that datasource. The template itself is not saved here, so the new datasource
    ''' exists only in the session object until a save.
    ''' </summary>
    Private Sub ButtonSelectDataSource_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonSelectDataSource.Click
        Dim field As ReportGenerator.Entities.TemplateField
        For Each field In CurrentTemplate.Fields
            TemplateService.FieldsMapper.Delete(field)
        Next

        Try
            ' If the selected value cannot be converted, CInt raises InvalidCastException and
            ' DatasourceID becomes 0, which disables the save buttons in Page_PreRender1.
            CurrentTemplate.DatasourceID = CInt(listBoxDataSource.SelectedValue)
        Catch ex As InvalidCastException
            CurrentTemplate.DatasourceID = 0
        End Try
        BindFieldList()
    End Sub

    Private Sub ButtonSaveAndRun_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonSaveAndRun_1.Click, buttonSaveAndRun_2.Click
        If DoSave() Then
            ' Opens the run page only after both the template and its fields saved, passing the
            ' template's TemplateID.
            Response.Redirect("CustomReportRun.aspx?id=" & CurrentTemplate.TemplateID)
        End If
    End Sub

    Private Sub ButtonSaveAndClose_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonSaveAndClose_1.Click, buttonSaveAndClose_2.Click
        ' Leaves only when the save succeeded; otherwise the page renders again, showing the title
        ' validator if the title was blank.
        If DoSave Then GoBack(True)
    End Sub

    Private Sub ButtonSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonApply_1.Click, buttonApply_2.Click
        DoSave()
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonCancel_1.Click, buttonCancel_2.Click
        ' Leaves without saving; unsaved edits remain only on the session template.
        GoBack(True)
    End Sub

    Private Sub ButtonDelete_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonDelete_1.Click, buttonDelete_2.Click
        ' Deletes through the template mapper, then returns to the report list. The delete buttons
        ' are enabled only for a template with a nonzero TemplateID.
        TemplateService.Mapper.Delete(CurrentTemplate)
        Response.Redirect("CustomReports.aspx")
    End Sub

    ''' <summary>
    ''' Saves the template first, so that DoSaveFields can copy its TemplateID onto each field, and
    ''' then saves the fields. Returns False for a blank title (marking the required validator
    ''' invalid), for a failed template save, or for any failed field save.
    ''' </summary>
    Private Function DoSave() As Boolean
        ' A title made only of spaces counts as blank, but a valid title is stored without
        ' trimming.
        If (textBoxReportTitle.Text.Trim = "") Then
            rfvTitle.IsValid = False
            Return False
        Else
            CurrentTemplate.Name = textBoxReportTitle.Text
            Dim res As Solvetix.Core.Mapping.MapperBase.SaveResultEnum = TemplateService.Mapper.Save(CurrentTemplate)

            If (res = Solvetix.Core.Mapping.MapperBase.SaveResultEnum.Failure) Then
                Return False
            ElseIf Not DoSaveFields() Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Copies each grid row's control values onto the matching entity in CurrentFieldList. Checked
    ''' rows are saved, and unchecked rows that were stored before are deleted. A failed field save
    ''' does not stop the loop; the failure is reported once at the end.
    ''' </summary>
    Private Function DoSaveFields() As Boolean
        Dim saved As Boolean = True
        Dim item As DataGridItem
        Dim field As ReportGenerator.Entities.TemplateField
        For Each item In gridFields.Items
            field = CType(CurrentFieldList(item.ItemIndex), ReportGenerator.Entities.TemplateField)

            field.FontName = CType(item.FindControl("listFontName"), DropDownList).SelectedValue
            field.FontSize = CInt(CType(item.FindControl("listFontSize"), DropDownList).SelectedValue)
            Try
                ' A width that is not a number raises FormatException and leaves the field's
                ' previous width unchanged.
                field.Width = System.Convert.ToInt32(CType(item.FindControl("textBoxWidth"), TextBox).Text)
            Catch ex As System.FormatException
                ' Keep the previous width when the entered value is not a number
            End Try
            field.FontBold = CType(item.FindControl("checkBoxFontBold"), CheckBox).Checked
            field.FontItalic = CType(item.FindControl("checkBoxFontItalic"), CheckBox).Checked
            field.FontUnderline = CType(item.FindControl("checkBoxFontUnderline"), CheckBox).Checked
            field.SortOrder = CInt(CType(item.FindControl("listSortOrder"), DropDownList).SelectedValue)
            field.DefaultFilterType = CType(CInt(CType(item.FindControl("listDefFilterType"), DropDownList).SelectedValue), DefaultFilterTypeEnum)
            field.Align = CType(CInt(CType(item.FindControl("listAlign"), DropDownList).SelectedValue), AlignmentEnum)
            ' Set after the template save, so fields of a template that is new in this request get
            ' its id.
            field.TemplateID = CurrentTemplate.TemplateID

            If CType(item.FindControl("checkBoxFieldIncluded"), CheckBox).Checked Then
                If (TemplateService.FieldsMapper.Save(field) = Solvetix.Core.Mapping.MapperBase.SaveResultEnum.Failure) Then
                    saved = False
                End If
            Else
                ' A TemplateFieldID of 0 marks a field that was never stored, so unchecking it
                ' needs no delete.
                If (field.TemplateFieldID <> 0) Then
                    TemplateService.FieldsMapper.Delete(field)
                End If
            End If
        Next
        Return saved
    End Function
End Class
