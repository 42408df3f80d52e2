''' <summary>
''' Task tree of TaskNav2: projects (positive ids) and tasks (negative ids) as table rows, each
''' expanded node followed by the children its page binds through BindSubItems. Expand and collapse
''' links call the page back with fullpagecallback=expand|collapse and param=node id.
''' </summary>
Public Class tvTasks
    Inherits WebControl

    ''' <summary>
    ''' Child rows of the node parentID, supplied by the page; RenderRows calls it with countOnly
    ''' False, right below an expanded row, so it must be set whenever a node can be expanded.
    ''' </summary>
    Public Delegate Function BindSubItemsDelegate(ByVal parentID As Integer, ByVal countOnly As Boolean) As DataView

    ''' <summary>
    ''' Holds boxed Integer ids. Contains and Remove compare by value, and SaveViewState turns it
    ''' into Integer(), so every element added must be an Integer.
    ''' </summary>
    Private _expanded As New ArrayList
    Public TaskNav2Parent As TaskNav2
    Public BindSubItems As BindSubItemsDelegate
    Public IsProjectBinding As Boolean
    Public DataSource As DataView
    ''' <summary>
    ''' Set only in OnDataBinding, so until DataBind runs IsEmpty is true and only the header row is
    ''' rendered.
    ''' </summary>
    Private _rows As DataView

    Public Sub New()
        ' Makes the control render as a table element, so the tr markup written by RenderContents
        ' lands inside it.
        MyBase.New(HtmlTextWriterTag.Table)
    End Sub

    ''' <summary>Ids of the expanded nodes; kept in view state and, through the page's Storage, between visits.</summary>
    Public ReadOnly Property ExpandedItems() As ArrayList
        Get
            Return _expanded
        End Get
    End Property

    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return _rows Is Nothing OrElse _rows.Count = 0
        End Get
    End Property

    ''' <summary>Expands or collapses the node param and stores the expanded set for the user.</summary>
    Public Function RaiseCallbackEvent(ByVal eventName As String, ByVal param As String, ByVal fullPage As Boolean) As String
        ' CInt throws on a param that isn't numeric, before the set or the storage is touched.
        Dim id As Integer = CInt(param)
        ' An id is added only once. A collapse of an id that isn't there leaves the list
        ' unchanged. Any other event name still falls through to the save below.
        If eventName = "expand" And Not _expanded.Contains(id) Then _expanded.Add(id)
        If eventName = "collapse" Then _expanded.Remove(id)
        ' The item is added before Save, so the saved state includes this change.
        TaskNav2Parent.Storage.AddItem(ZalteRex.Common.StorageItem.FromControl(Me, ID, _expanded))
        TaskNav2Parent.Storage.Save()
        Return ""
    End Function

    Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
        ' The base call raises DataBinding first, so a handler can still set DataSource and have
        ' it picked up here.
        MyBase.OnDataBinding(e)
        _rows = DataSource
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' ToArray(GetType(Integer)) throws if any element isn't an Integer.
        Return New Pair(MyBase.SaveViewState(), _expanded.ToArray(GetType(Integer)))
    End Function

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        Dim p As Pair = CType(savedState, Pair)
        MyBase.LoadViewState(p.First)
        ' Clearing first makes the restored ids replace, not merge with, anything already in the
        ' list.
        _expanded.Clear()
        _expanded.AddRange(CType(p.Second, Integer()))
    End Sub

    Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
        ' Eight columns, matching each row: an empty cell for the checkbox, the title and the six
        ' fields of the loop below.
        writer.Write("<tr><th></th><th>{TITLE}</th><th>{TYPE}</th><th>{CATEGORY}</th><th>{STATUS}</th><th>{ASSIGNED_TO}</th><th>{DUE_DATE}</th><th>%</th></tr>")
        If Not _rows Is Nothing Then RenderRows(writer, _rows, 0)
    End Sub

    Private Sub RenderRows(ByVal writer As HtmlTextWriter, ByVal rows As DataView, ByVal level As Integer)
        ' When the page has no "ids" control, no checkboxes are written at this level.
        Dim ids As Control = Page.FindControl("ids")
        For Each row As DataRowView In rows
            Dim id As Integer = CInt(row("ID"))
            ' Expandability comes from the parent's VisibleHash, not from BindSubItems. An id in
            ' _expanded but missing from the hash renders collapsed and isn't recursed into.
            Dim hasChildren As Boolean = TaskNav2Parent.VisibleHash.Contains(id)
            Dim expanded As Boolean = hasChildren And _expanded.Contains(id)
            writer.Write("<tr><td>")
            ' Checked task ids go to the page's "ids" field as "12,40," for copying.
            If id < 0 And Not ids Is Nothing Then
                ' Each checkbox shares the name UniqueID$chk, so getElementsByName gathers the
                ' boxes of every level, and every click rebuilds the whole field. The value is
                ' -id, the positive task number. The "<" is escaped because the script sits inside
                ' an attribute.
                writer.Write("<input type=""checkbox"" name=""{0}$chk"" value=""{1}"" onclick=""var c=document.getElementsByName(this.name),v='';for(var i=0;i&lt;c.length;i++)if(c[i].checked)v+=c[i].value+',';document.getElementById('{2}').value=v;"" />", UniqueID, -id, ids.ClientID)
            End If
            ' Indent is 16 px per level, e.g. level 2 gives padding-left:32px.
            writer.Write("</td><td style=""padding-left:{0}px"">", level * 16)
            If hasChildren Then
                ' The signed id is sent, so a project and a task with the same number stay
                ' distinct.
                writer.Write("<a href=""{0}?fullpagecallback={1}&amp;param={2}"">{3}</a> ", Page.Request.Path, IIf(expanded, "collapse", "expand"), id, IIf(expanded, "-", "+"))
            End If
            ' A negative id -40 gives TaskDetails.aspx?id=40; a positive 7 gives
            ' ProjectDetails.aspx?id=7.
            writer.Write("<a href=""{0}?id={1}"">", IIf(id > 0, "ProjectDetails.aspx", "TaskDetails.aspx"), Math.Abs(id))
            writer.WriteEncodedText(Convert.ToString(row("Title")))
            writer.Write("</a></td>")
            For Each col As String In New String() {"Type", "Category", "Status", "AssignedTo", "DueDate", "PercentCompleted"}
                writer.Write("<td>")
                ' Dates show only the date part, in the current culture. Other values, DBNull
                ' included, go through Convert.ToString.
                If TypeOf row(col) Is DateTime Then
                    writer.WriteEncodedText(CDate(row(col)).ToShortDateString())
                Else
                    writer.WriteEncodedText(Convert.ToString(row(col)))
                End If
                writer.Write("</td>")
            Next
            writer.Write("</tr>")
            ' Depth-first: the children come right after their parent row, one indent deeper, and
            ' recursion stops at nodes that are collapsed or missing from VisibleHash.
            If expanded Then RenderRows(writer, BindSubItems(id, False), level + 1)
        Next
    End Sub
End Class
