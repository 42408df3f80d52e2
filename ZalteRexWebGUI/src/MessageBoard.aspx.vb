Imports System.Text.RegularExpressions
Imports System.Xml
Imports ZalteRex.Common
Imports ZalteRex.BusinessLogic.Entities

Public Class MessageBoard
    Inherits System.Web.UI.Page
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub


    Protected WithEvents tblMsgBoard As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents ParLbl As System.Web.UI.WebControls.Label
    Protected WithEvents ParIDLbl As System.Web.UI.WebControls.Label
    Protected WithEvents Descr As System.Web.UI.WebControls.Label
    Protected WithEvents MsgBoard As MessageBoardControl
    Protected WithEvents ucPleaseWait As PleaseWait
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    Protected RM As IResourceProvider = Configuration.ResourceProvider

    'convert includes html markup into memory buffer, then parse it,
    'translate all tokens (strings without spaces between braces - "{string_id}")
    'thanks to that tokens markup could be used inside of html tags
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)

        ' The page renders into an in-memory buffer first, so that brace tokens such as {TASK} can
        ' be replaced before any output reaches the real writer; writing straight to writer would
        ' send the tokens to the browser unchanged.
        Dim strWriter As New System.IO.StringWriter
        Dim htmlWriter As New System.Web.UI.HtmlTextWriter(strWriter)
        MyBase.Render(htmlWriter)
        htmlWriter.Close()

        Dim htmlText As String = strWriter.GetStringBuilder.ToString

        writer.Write(processElements(htmlText.ToString))
    End Sub

    ''' <summary>
    ''' Tokens match \{\w*\}, which means only letters, digits and underscores between braces:
    ''' "{NO_DUE}" matches, but "{a b}" does not. Each matched token, braces included, is passed as
    ''' the id to getLocalizedString.
    ''' </summary>
    Protected Function processElements(ByVal srcText As String) As String
        Dim r As System.Text.RegularExpressions.Regex
        r = New System.Text.RegularExpressions.Regex("\{\w*\}")

        Dim mc As MatchCollection

        ' Matching runs once, on the original text, so tokens that appear inside the inserted
        ' translations are never translated.
        mc = System.Text.RegularExpressions.Regex.Matches(srcText, "\{\w*\}")

        Dim ret As String = srcText

        Dim m As Match
        For Each m In mc
            Trace.Write("localizer", "m.Value=" & m.Value & ", localized string=" & getLocalizedString(m.Value))
            If m.Value <> "{}" Then
                ' String.Replace replaces every occurrence at once, so a token that appears twice
                ' is fully handled by its first match; the later match finds nothing left to
                ' replace.
                ret = ret.Replace(m.Value, getLocalizedString(m.Value))
            End If
        Next
        Return ret
    End Function

    Private _localizedStrings As XmlNodeList
    Protected ReadOnly Property LocalizedStrings() As XmlNodeList
        Get
            ' The list is loaded lazily, on first use, and cached for the life of this page
            ' instance; the key is the name of the page's runtime type.
            If _localizedStrings Is Nothing Then
                Dim pageType As Type = CType(Me.GetType, Type)
                _localizedStrings = LocalizationHelper.GetLocalizedStrings(pageType.Name)
            End If
            Return _localizedStrings
        End Get
    End Property

    Protected Function getLocalizedString(ByVal id As String) As String
        Return LocalizationHelper.getLocalizedString(LocalizedStrings, id)
    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This registration comes before the early exit, so the post button is wired up even when
        ' the query string is incomplete.
        ucPleaseWait.RegisterControl(MsgBoard.PostButton)
        If Request("id") Is Nothing Or Request("type") Is Nothing Then
            Exit Sub
        End If
        Dim parID As Integer
        ' CInt throws on a non-numeric id. The type value is converted to the enum with no range
        ' check.
        parID = CInt(Request("id"))
        Dim parType As Message.ParentTypeEnum
        parType = CInt(Request("type"))
        Me.MsgBoard.ParentID = parID
        Me.MsgBoard.ParentType = parType

        ' The cast fails unless the request's principal is a CustomPrincipal.
        Me.MsgBoard.CurrentUser = CType(Context.User, ZalteRex.Web.Security.CustomPrincipal).User
        ' The label gets a token such as "{TASK}", which Render then localizes.
        Me.ParLbl.Text = "{" & parType.ToString.ToUpper & "}"
        Me.ParIDLbl.Text = parID
        Dim t As BusinessLogic.Entities.Task
        ' Only a Task parent fills the description and the board's ProjectID; any other parent
        ' type leaves them unset.
        Select Case parType
            Case Message.ParentTypeEnum.Task
                t = CType(BusinessLogic.Operations.TaskService.Mapper.Find(parID), BusinessLogic.Entities.Task)
                Me.Descr.Text = t.Title
                Me.MsgBoard.ProjectID = t.ProjectID
        End Select
    End Sub
End Class
