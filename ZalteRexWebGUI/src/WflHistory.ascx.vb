' Shows the workflow history of one parent object in a grid. The page must set ParentObject and
' then call BindGrid, because Page_Load does nothing. BindGrid maps the object's runtime class
' name to an object-type value and fetches that object's history. It sorts the rows by date, binds
' them and shows either the grid or the no-data table. ItemDataBound then rewrites the numeric
' codes in the second column as words.
Imports System.Data
Imports System.Web.UI
Imports ZalteRex.Common
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations

Public Class WflHistory
    Inherits LocalizedControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents dgHistory As System.Web.UI.WebControls.DataGrid
    Protected WithEvents tblNoData As System.Web.UI.HtmlControls.HtmlTable

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Holds whatever object the page assigns; BindGrid reads both its class name and its id
    ''' member.
    ''' </summary>
    Private _parentObject As Object
    Public Property ParentObject() As Object
        Get
            Return _parentObject
        End Get
        Set(ByVal Value As Object)
            _parentObject = Value
        End Set
    End Property

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub

    Public Sub BindGrid()
        Dim ws As New WorkflowService
        Dim ds As DataSet
        Dim field As String
        Dim val As WorkflowEntry.ObjectTypeEnum

        ' Name is the class name without its namespace, so an instance of Bug yields "Bug".
        field = CType(Me.ParentObject, Object).GetType.Name.ToString

        ' If no name matches, val keeps the enum default of zero, and that value is still passed
        ' to the query.
        If field = "Project" Then
            val = WorkflowEntry.ObjectTypeEnum.Project
        Else

            If field = "Bug" Then
                val = WorkflowEntry.ObjectTypeEnum.Bug
            Else

                If field = "Attachment" Then
                    val = WorkflowEntry.ObjectTypeEnum.Attachment
                Else

                    If field = "Message" Then
                        val = WorkflowEntry.ObjectTypeEnum.BoardMessage
                    Else

                        If field = "Request" Then
                            val = WorkflowEntry.ObjectTypeEnum.Request
                        Else

                            If field = "Task" Then
                                val = WorkflowEntry.ObjectTypeEnum.Task
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' The id member is resolved late at run time, so a parent without it throws here.
        ds = WorkflowService.Mapper.GetWflHistoryForObject(CInt(CType(Me.ParentObject, Object).id), Convert.ToInt32(val))
        ' Ascending order lists the oldest entry first.
        ds.Tables(0).DefaultView.Sort = "EntryDate ASC"

        Me.dgHistory.DataSource = ds.Tables(0).DefaultView
        Me.dgHistory.DataBind()

        ' With no rows the grid would render empty, so the no-data table replaces it.
        If ds.Tables(0).DefaultView.Count = 0 Then
            Me.dgHistory.Visible = False
            Me.tblNoData.Visible = True
        Else
            Me.dgHistory.Visible = True
            Me.tblNoData.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Runs for every bound item, header included. A second cell of "2" becomes "Change", and any
    ''' text other than "1" or "2" stays unchanged.
    ''' </summary>
    Private Sub dgHistory_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgHistory.ItemDataBound
        Dim cellValue As String = CType(e.Item, System.Web.UI.WebControls.TableRow).Cells(1).Text
        If cellValue = "1" Then
            CType(e.Item, System.Web.UI.WebControls.TableRow).Cells(1).Text = "Add"
        Else
            If cellValue = "2" Then
                CType(e.Item, System.Web.UI.WebControls.TableRow).Cells(1).Text = "Change"
            End If
        End If
    End Sub
End Class
