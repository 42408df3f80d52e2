Imports System
Imports System.Data
Imports System.Security.Cryptography
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Common
Imports ZalteRex.DataFacade
Imports ZalteRex.PermissionSystem
Public Class ObjectNotFound
    Inherits System.Web.UI.Page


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


#Region "Page Load"


    ''' <summary>
    ''' Shows the details of the last not-found exception the application placed in session under
    ''' "_lastNotFoundException"; with nothing there, the details table is hidden.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' CType throws InvalidCastException if this session key holds an object of any other type.
        Dim exc As Solvetix.Core.ObjectNotFoundException = _
                    CType(Session("_lastNotFoundException"), Solvetix.Core.ObjectNotFoundException)


        If Not exc Is Nothing Then
            moreInfo.Visible = True
            With exc
                EntityLbl.Text = .ObjectType.FullName
                IDlbl.Text = Server.HtmlEncode(CStr(.ObjectID))
                mapperLbl.Text = .Mapper.GetType.FullName
                ' Line breaks become <br> so each stack frame shows on its own line in the label's
                ' HTML.
                stackLbl.Text = .StackTrace.ToString.Replace(ControlChars.CrLf, "<br>")
            End With

        Else
            ' if we don't have an exception in session, don't show details
            moreInfo.Visible = False
        End If
    End Sub

#End Region
End Class
