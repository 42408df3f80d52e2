''' <summary>
''' Control values a page keeps between visits (filter choices, dates, expanded tree nodes). Items
''' are named as StorageItem.FromControl names them; a set is kept for the application's life under a key
''' made of the page type name and the user id (e.g. "tasknav2_aspx7"), so it outlives the session.
''' Names and keys compare case-insensitively ("ASP.TaskNav2_aspx" and "ASP.tasknav2_aspx" match).
''' </summary>
Public Class PersistentStorage

    ' Saved sets by key, for the life of the application.
    Private Shared _saved As New Hashtable(StringComparer.OrdinalIgnoreCase)
    Private _page As System.Web.UI.Page
    Private _items As New Hashtable(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal page As System.Web.UI.Page)
        _page = page
    End Sub

    Public Sub AddItem(ByVal item As StorageItem)
        _items(item.Name) = item.Value
    End Sub

    ''' <summary>Replaces the items held with the set saved for this page and user.</summary>
    Public Sub Load()
        _items.Clear()
        SyncLock _saved
            Dim saved As Hashtable = CType(_saved(DefaultKey), Hashtable)
            If Not saved Is Nothing Then
                For Each entry As DictionaryEntry In saved
                    _items(entry.Key) = entry.Value
                Next
            End If
        End SyncLock
    End Sub

    Public Sub Save()
        SaveSpecial(DefaultKey)
    End Sub

    ''' <summary>
    ''' Adds the items held to the set saved under key, keeping the set's other items, so a page
    ''' can preset one choice of another page (e.g. the project of TaskNav2_aspx plus user id).
    ''' </summary>
    Public Sub SaveSpecial(ByVal key As String)
        SyncLock _saved
            Dim saved As Hashtable = CType(_saved(key), Hashtable)
            If saved Is Nothing Then
                saved = New Hashtable(StringComparer.OrdinalIgnoreCase)
                _saved(key) = saved
            End If
            For Each entry As DictionaryEntry In _items
                saved(entry.Key) = entry.Value
            Next
        End SyncLock
    End Sub

    ''' <summary>Restores every control of the page that has a loaded item.</summary>
    Public Sub PopulateControls()
        PopulateAll(_page.Controls)
    End Sub

    ''' <summary>
    ''' Restores one control from the loaded items: a drop-down's selection (only if the list holds
    ''' that value), a check box, a calendar's date, or a tree's expanded items. A control with no
    ''' item is left as it is.
    ''' </summary>
    Public Sub PopulateControls(ByVal ctrl As System.Web.UI.Control)
        Dim typ As Type = ctrl.GetType
        Dim name As String
        If typ.Equals(GetType(System.Web.UI.WebControls.DropDownList)) OrElse typ.Equals(GetType(System.Web.UI.WebControls.CheckBox)) _
            OrElse typ.Equals(GetType(JSCalendar.JSCalendarControl)) Then
            name = typ.ToString & "~" & ctrl.ID & "~" & ctrl.Page.GetType().ToString
        Else
            name = "tvTasks~" & ctrl.ID & "~" & typ.ToString
        End If
        If Not _items.ContainsKey(name) Then Exit Sub
        Dim value As Object = _items(name)

        If TypeOf ctrl Is System.Web.UI.WebControls.DropDownList Then
            Dim ddl As System.Web.UI.WebControls.DropDownList = CType(ctrl, System.Web.UI.WebControls.DropDownList)
            If Not ddl.Items.FindByValue(CStr(value)) Is Nothing Then
                ddl.ClearSelection()
                ddl.SelectedValue = CStr(value)
            End If
        ElseIf TypeOf ctrl Is System.Web.UI.WebControls.CheckBox Then
            CType(ctrl, System.Web.UI.WebControls.CheckBox).Checked = CBool(value)
        ElseIf TypeOf ctrl Is JSCalendar.JSCalendarControl Then
            CType(ctrl, JSCalendar.JSCalendarControl).Date = CStr(value)
        Else
            ' A tree stores its expanded item ids as "~12~-5" (StorageItem.FromControl).
            Dim prop As Reflection.PropertyInfo = typ.GetProperty("ExpandedItems")
            If prop Is Nothing Then Exit Sub
            Dim list As IList = CType(prop.GetValue(ctrl, Nothing), IList)
            list.Clear()
            For Each id As String In CStr(value).Split("~"c)
                If id <> "" Then list.Add(CInt(id))
            Next
        End If
    End Sub

    ''' <summary>Runs a data facade storage command (see StorageProxy.ExecuteCommand).</summary>
    Public Function ExecuteCommand(ByVal commandName As String, ByVal ParamArray params() As Object) As Object
        Return ZalteRex.DataFacade.StorageProxy.Storage.ExecuteCommand(commandName, params)
    End Function

    Private Sub PopulateAll(ByVal controls As System.Web.UI.ControlCollection)
        For Each ctrl As System.Web.UI.Control In controls
            If Not ctrl.ID Is Nothing Then PopulateControls(ctrl)
            PopulateAll(ctrl.Controls)
        Next
    End Sub

    ''' <summary>The page type name without its namespace, plus the current user id.</summary>
    Private ReadOnly Property DefaultKey() As String
        Get
            Return _page.GetType().Name & ZalteRex.Web.Security.TTSecurity.GetUserID().ToString
        End Get
    End Property

End Class
