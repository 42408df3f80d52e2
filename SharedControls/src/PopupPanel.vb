' Renders a panel that can float at fixed pixel coordinates or sit in normal flow, with control
' over each border side, and emits client script that shows, hides and toggles panels by element
' id. Appearance properties are plain fields read only at render time. Render turns them into
' inline style entries before writing the begin tag. The first panel rendered on a page emits the
' script, and the others share it through a common registration key.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

<DefaultProperty("Text"), _
ToolboxData("<{0}:PopupPanel runat=server></{0}:PopupPanel>")> _
Public Class PopupPanel
    Inherits Panel

#Region "Properties"
    <Category("Appearance"), DefaultValue("")> _
    Public Property Title() As String
        Get
            ' Visual Basic's = treats Nothing as equal to an empty string, so an unset title is
            ' replaced with an empty string here and the getter never returns Nothing.
            If _title = String.Empty Then
                _title = ""
            End If

            Return _title
        End Get
        Set(ByVal Value As String)
            _title = Value
        End Set
    End Property
    Private _title As String

    ''' <summary>
    ''' Used with Y as the left offset in pixels when Absolute is true; the backing field starts at
    ''' 0 and is ignored in flow layout.
    ''' </summary>
    <Category("Appearance"), DefaultValue("10")> _
    Public Property X() As Integer
        Get
            Return _x
        End Get
        Set(ByVal Value As Integer)
            _x = Value
        End Set
    End Property
    Private _x As Integer

    <Category("Appearance"), DefaultValue("10")> _
    Public Property Y() As Integer
        Get
            Return _y
        End Get
        Set(ByVal Value As Integer)
            _y = Value
        End Set
    End Property
    Private _y As Integer

    <Category("Appearance"), DefaultValue("False")> _
    Public Property ShowScrollBars() As Boolean
        Get
            Return _showScrollBars
        End Get
        Set(ByVal Value As Boolean)
            _showScrollBars = Value
        End Set
    End Property
    Private _showScrollBars As Boolean = False

    <Category("Appearance"), DefaultValue("True")> _
    Public Property ShowBorder() As Boolean
        Get
            Return _showBorder
        End Get
        Set(ByVal Value As Boolean)
            _showBorder = Value
        End Set
    End Property
    Private _showBorder As Boolean = True

    ''' <summary>
    ''' When true the panel is positioned by X and Y; when false it renders as a non-floating block
    ''' and X and Y are unused.
    ''' </summary>
    <Category("Appearance"), DefaultValue("True")> _
    Public Property Absolute() As Boolean
        Get
            Return _absolute
        End Get
        Set(ByVal Value As Boolean)
            _absolute = Value
        End Set
    End Property
    Private _absolute As Boolean = True

    ''' <summary>
    ''' The four side flags apply only when ShowBorder is false; with ShowBorder true they are
    ''' ignored.
    ''' </summary>
    <Category("Appearance"), DefaultValue("False")> _
    Public Property TopBorderVisible() As Boolean
        Get
            Return _topBorder
        End Get
        Set(ByVal Value As Boolean)
            _topBorder = Value
        End Set
    End Property
    Private _topBorder As Boolean = False

    <Category("Appearance"), DefaultValue("False")> _
    Public Property LeftBorderVisible() As Boolean
        Get
            Return _leftBorder
        End Get
        Set(ByVal Value As Boolean)
            _leftBorder = Value
        End Set
    End Property
    Private _leftBorder As Boolean = False

    <Category("Appearance"), DefaultValue("False")> _
    Public Property RightBorderVisible() As Boolean
        Get
            Return _rightBorder
        End Get
        Set(ByVal Value As Boolean)
            _rightBorder = Value
        End Set
    End Property
    Private _rightBorder As Boolean = False

    <Category("Appearance"), DefaultValue("False")> _
    Public Property BottomBorderVisible() As Boolean
        Get
            Return _bottomBorder
        End Get
        Set(ByVal Value As Boolean)
            _bottomBorder = Value
        End Set
    End Property
    Private _bottomBorder As Boolean = False

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Gray is assigned at construction, so any BackColor set in markup or code afterwards replaces
    ''' it.
    ''' </summary>
    Public Sub New()
        BackColor = Drawing.Color.Gray
    End Sub

#End Region

    Private Const javaScriptCode1 As String = _
"function showPanel(panelID)" & ChrW(13) & ChrW(10) & _
"{" & ChrW(13) & ChrW(10) & _
"   var pnl = document.getElementById(panelID);" & ChrW(13) & ChrW(10) & _
"   pnl.style.display = 'block';" & ChrW(13) & ChrW(10) & _
"}" & ChrW(13) & ChrW(10)


    Private Const javaScriptCode2 As String = _
"function hidePanel(panelID)" & ChrW(13) & ChrW(10) & _
"{" & ChrW(13) & ChrW(10) & _
"   var pnl = document.getElementById(panelID);" & ChrW(13) & ChrW(10) & _
"   pnl.style.display= 'none';" & ChrW(13) & ChrW(10) & _
"   enableControls(); " & ChrW(13) & ChrW(10) & _
"}" & ChrW(13) & ChrW(10)

    ''' <summary>
    ''' Script shared by every panel on the page: showPanel and hidePanel set the element's display,
    ''' and showHidePanel hides only when the inline display is exactly block, so a panel with no
    ''' inline display is shown on the first toggle. hidePanel also calls enableControls, which this
    ''' script does not define, so the page must provide it.
    ''' </summary>
    Private Const javaScriptCode As String = _
        "function showPanel(panelID)" & ChrW(13) & ChrW(10) & _
"{" & ChrW(13) & ChrW(10) & _
"   var pnl = document.getElementById(panelID);" & ChrW(13) & ChrW(10) & _
"   pnl.style.display = 'block';" & ChrW(13) & ChrW(10) & _
"}" & ChrW(13) & ChrW(10) & _
ChrW(13) & ChrW(10) & _
"function hidePanel(panelID)" & ChrW(13) & ChrW(10) & _
"{" & ChrW(13) & ChrW(10) & _
"   var pnl = document.getElementById(panelID);" & ChrW(13) & ChrW(10) & _
"   pnl.style.display= 'none';" & ChrW(13) & ChrW(10) & _
"   enableControls(); " & ChrW(13) & ChrW(10) & _
"}" & ChrW(13) & ChrW(10) & _
ChrW(13) & ChrW(10) & _
"function showHidePanel(panelID)" & ChrW(13) & ChrW(10) & _
"{" & ChrW(13) & ChrW(10) & _
"   var pnl = document.getElementById(panelID);" & ChrW(13) & ChrW(10) & _
"   if(pnl.style.display == 'block')" & ChrW(13) & ChrW(10) & _
"   {" & ChrW(13) & ChrW(10) & _
"     hidePanel(panelID);" & ChrW(13) & ChrW(10) & _
"   }" & ChrW(13) & ChrW(10) & _
"   else" & ChrW(13) & ChrW(10) & _
"   {" & ChrW(13) & ChrW(10) & _
"     showPanel(panelID);" & ChrW(13) & ChrW(10) & _
"   }" & ChrW(13) & ChrW(10) & _
"}" & ChrW(13) & ChrW(10)

    ''' <summary>
    ''' Registration key shared by all PopupPanel instances, so the script check in Render is made
    ''' once per page rather than once per panel.
    ''' </summary>
    Private Const javaScriptKey As String = "PopupPanelHider"

    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)

        ' The first panel rendered registers the key and writes the script inline before its own
        ' tag; later panels find the key registered and write nothing extra.
        If Not (Page.IsClientScriptBlockRegistered(javaScriptKey)) Then
            ' Register the client script block if it has not been registered
            ' This guarantees the script will be output once, regardless of
            ' how many times the panel is placed on the page
            Page.RegisterClientScriptBlock(javaScriptKey, javaScriptCode)
            output.WriteFullBeginTag("script")
            output.Write(ChrW(13) & ChrW(10) & javaScriptCode)
            output.WriteEndTag("script")
        End If

        ' Entries go into the inline Style collection, which RenderBeginTag writes as the style
        ' attribute, so all of them must be added before the begin tag; for example X = 10 and Y =
        ' 20 yield left:10px and top:20px.
        If Absolute Then
            Style.Add("position", "absolute")
            Style.Add("left", X.ToString & "px")
            Style.Add("top", Y.ToString & "px")
        Else
            Style.Add("display", "block")
            Style.Add("clear", "none")

        End If
        If ShowScrollBars Then
            Style.Add("overflow", "auto")
        End If

        ' Each side is set to 1px solid only when no CssClass is set, leaving a stylesheet free to
        ' define the border look.
        If ShowBorder Then
            Style.Add("border", "1")
            If CssClass = String.Empty Then
                Style.Add("BORDER-RIGHT", "1px solid")
                Style.Add("BORDER-TOP", "1px solid")
                Style.Add("BORDER-LEFT", "1px solid")
                Style.Add("BORDER-BOTTOM", "1px solid")
            End If
        Else
            ' With ShowBorder off, each side is either 1px solid or none; for example, setting
            ' only TopBorderVisible gives a solid top and no border on the other three sides.
            If Not TopBorderVisible And Not BottomBorderVisible And Not LeftBorderVisible And Not RightBorderVisible Then
                Style.Add("BORDER-TOP", "none")
                Style.Add("BORDER-BOTTOM", "none")
                Style.Add("BORDER-LEFT", "none")
                Style.Add("BORDER-RIGHT", "none")
            Else
                If TopBorderVisible Then
                    Style.Add("BORDER-TOP", "1px solid")
                Else
                    Style.Add("BORDER-TOP", "none")
                End If
                If BottomBorderVisible Then
                    Style.Add("BORDER-BOTTOM", "1px solid")
                Else
                    Style.Add("BORDER-BOTTOM", "none")
                End If
                If LeftBorderVisible Then
                    Style.Add("BORDER-LEFT", "1px solid")
                Else
                    Style.Add("BORDER-LEFT", "none")
                End If
                If RightBorderVisible Then
                    Style.Add("BORDER-RIGHT", "1px solid")
                Else
                    Style.Add("BORDER-RIGHT", "none")
                End If
            End If
        End If


        ' RenderBeginTag
        MyBase.RenderBeginTag(output)

        ' Output the content
        MyBase.RenderContents(output)

        ' RenderEndTag
        MyBase.RenderEndTag(output)


    End Sub

End Class
