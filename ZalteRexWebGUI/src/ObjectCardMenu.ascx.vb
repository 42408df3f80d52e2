' Provides a row of five image buttons (save and close, save and add, apply, delete, cancel) and
' previous/next hyperlinks for a host page. The host sets each button's visibility and enabled
' state through the indexed ButtonVisible and ButtonEnabled properties. Those values live in two
' hashtables held in view state, so they survive postbacks. Page_PreRender applies the stored
' values to the table cells and buttons, so changes made during Load or event handling reach the
' render. Clicks on all five buttons go through one handler, which raises ButtonClicked with the
' matching ButtonType.
Imports System.Drawing
Imports System.Web.UI.WebControls

Public Class ObjectCardMenu
    Inherits System.Web.UI.UserControl


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

#Region "Page Load"
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub
#End Region

#Region "Buttons Management"
#Region "Properties/Declarations"
    ''' <summary>
    ''' Used as the key in both state hashtables and as the value carried by ButtonClickedEventArgs.
    ''' </summary>
    Public Enum ButtonType
        SaveAndClose
        SaveAndAdd
        Apply
        Delete
        Cancel
    End Enum

    ''' <summary>
    ''' A new table is created on every request, but it is stored in view state only when no table
    ''' is there yet. On a postback the restored table is returned instead of this one.
    ''' </summary>
    Private _btnVisibleHash As New Hashtable
    Private ReadOnly Property _btnVisible() As Hashtable
        Get
            If ViewState("_btnVisible") Is Nothing Then
                ViewState.Add("_btnVisible", _btnVisibleHash)
            End If
            Return ViewState("_btnVisible")
        End Get
    End Property

    ''' <summary>
    ''' Reading a button that has no entry stores True, so buttons are visible by default. The read
    ''' also gives PreRender an entry to apply.
    ''' </summary>
    Public Property ButtonVisible(ByVal button As ButtonType) As Boolean
        Get
            If Not _btnVisible.ContainsKey(button) Then
                _btnVisible.Add(button, True)
            End If
            Return _btnVisible(button)
        End Get
        Set(ByVal Value As Boolean)
            ' set property value
            If Not _btnVisible.ContainsKey(button) Then
                _btnVisible.Add(button, Value)
            Else
                _btnVisible(button) = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Works the same way as the visibility table, under its own view-state key.
    ''' </summary>
    Private _btnEnabledHash As New Hashtable
    Private ReadOnly Property _btnEnabled() As Hashtable
        Get
            If ViewState("_btnEnabled") Is Nothing Then
                ViewState.Add("_btnEnabled", _btnEnabledHash)
            End If
            Return ViewState("_btnEnabled")
        End Get
    End Property

    ''' <summary>
    ''' A button with no entry reads as enabled, and the read stores True.
    ''' </summary>
    Public Property ButtonEnabled(ByVal button As ButtonType) As Boolean
        Get
            If Not _btnEnabled.ContainsKey(button) Then
                _btnEnabled.Add(button, True)
            End If
            Return _btnEnabled(button)
        End Get
        Set(ByVal Value As Boolean)
            If Not _btnEnabled.ContainsKey(button) Then
                _btnEnabled.Add(button, Value)
            Else
                _btnEnabled(button) = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changes only the three saving buttons; Delete and Cancel keep their state.
    ''' </summary>
    Public Sub SetSavingEnabled(ByVal enabled As Boolean)
        Me.ButtonEnabled(ButtonType.Apply) = enabled
        Me.ButtonEnabled(ButtonType.SaveAndAdd) = enabled
        Me.ButtonEnabled(ButtonType.SaveAndClose) = enabled
    End Sub

    ''' <summary>
    ''' Maps the enum value to its button control and sets the script as that button's client
    ''' onclick attribute.
    ''' </summary>
    Public Sub AddButtonClickScript(ByVal button As ButtonType, ByVal jScript As String)

        Dim ctrlButton As SharedControls.MyImageButton
        Select Case button
            Case ButtonType.Apply
                ctrlButton = Save
            Case ButtonType.Cancel
                ctrlButton = Cancel
            Case ButtonType.Delete
                ctrlButton = Delete
            Case ButtonType.SaveAndAdd
                ctrlButton = SaveNAdd
            Case ButtonType.SaveAndClose
                ctrlButton = SaveNClose
        End Select

        ctrlButton.Attributes.Add("onclick", jScript)

    End Sub
#End Region

#Region "Visibility / Events"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    ' common event arguments and declarations
    Public Class ButtonClickedEventArgs
        Inherits EventArgs
        Private _btnId As ButtonType

        Public ReadOnly Property Button() As ButtonType
            Get
                Return _btnId
            End Get
        End Property

        ''' <summary>
        ''' Records which button was clicked; the value cannot be changed afterwards.
        ''' </summary>
        Public Sub New(ByVal clickedButton As ButtonType)
            MyBase.New()
            _btnId = clickedButton
        End Sub
    End Class

    Public Event ButtonClicked(ByVal sender As Object, ByVal e As ButtonClickedEventArgs)

    ''' <summary>
    ''' Finds the pressed button by comparing the sender's reference with each control, then reports
    ''' it as a ButtonType. Hosts therefore handle one event instead of five Click events.
    ''' </summary>
    Private Sub button_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) _
        Handles Cancel.Click, Delete.Click, Save.Click, SaveNAdd.Click, SaveNClose.Click

        ' button pressed variable
        Dim buttonPressed As ButtonType

        If sender Is Cancel Then
            buttonPressed = buttonPressed.Cancel
        ElseIf sender Is Delete Then
            buttonPressed = buttonPressed.Delete
        ElseIf sender Is Save Then
            buttonPressed = buttonPressed.Apply
        ElseIf sender Is SaveNAdd Then
            buttonPressed = buttonPressed.SaveAndAdd
        ElseIf sender Is SaveNClose Then
            buttonPressed = buttonPressed.SaveAndClose
        End If

        ' rise button clicked event
        RaiseEvent ButtonClicked(Me, New ButtonClickedEventArgs(buttonPressed))
    End Sub

    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' set visibility for each button
        ' this is needed because of page state setting
        Dim btn As ButtonType
        ' Only buttons with an entry in the table are touched, so a button never read or set keeps
        ' the visibility given in the markup. Visibility is set on the enclosing table cell, which
        ' hides the cell together with its button.
        Dim enum1 As IDictionaryEnumerator = _btnVisible.GetEnumerator
        While enum1.MoveNext
            Dim de As DictionaryEntry = CType(enum1.Current, DictionaryEntry)
            btn = CType(de.Key, ButtonType)
            Dim btnVisible As Boolean = CType(de.Value, Boolean)

            Select Case btn

                Case ButtonType.Apply
                    Me.tdSave.Visible = btnVisible
                Case ButtonType.Cancel
                    Me.tdCancel.Visible = btnVisible
                Case ButtonType.Delete
                    Me.tdDelete.Visible = btnVisible
                Case ButtonType.SaveAndAdd
                    Me.tdSaveNAdd.Visible = btnVisible
                Case ButtonType.SaveAndClose
                    Me.tdSaveNClose.Visible = btnVisible

            End Select
        End While

        ' Enabled state is set on the button controls themselves, and again only for buttons with
        ' a stored entry.
        enum1 = _btnEnabled.GetEnumerator
        While enum1.MoveNext
            Dim de As DictionaryEntry = CType(enum1.Current, DictionaryEntry)
            btn = CType(de.Key, ButtonType)
            Dim btnEnabled As Boolean = CType(de.Value, Boolean)

            Select Case btn

                Case ButtonType.Apply
                    Save.Enabled = btnEnabled
                Case ButtonType.Cancel
                    Cancel.Enabled = btnEnabled
                Case ButtonType.Delete
                    Delete.Enabled = btnEnabled
                Case ButtonType.SaveAndAdd
                    SaveNAdd.Enabled = btnEnabled
                Case ButtonType.SaveAndClose
                    SaveNClose.Enabled = btnEnabled

            End Select
        End While
    End Sub

#End Region
#End Region

#Region "PrevNext Props"
    ''' <summary>
    ''' Exposes the previous/next hyperlinks so the host page can configure them.
    ''' </summary>
    Public ReadOnly Property PrevHL() As HyperLink
        Get
            Return hlPrev
        End Get
    End Property
    Public ReadOnly Property NextHL() As HyperLink
        Get
            Return hlNext
        End Get
    End Property
#End Region

End Class
