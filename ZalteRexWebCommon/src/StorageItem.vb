' Captures a control's state as a name/value pair for the page's storage. FromControl builds the
' name from control type, ID and page type joined by "~". The same control on the same page type
' therefore maps to the same entry across requests.
Imports System.Web.UI.WebControls

Public Class StorageItem

    Public Shared Function FromControl(ByVal initValue As Object, Optional ByVal ctrlID As String = "", Optional ByVal ArrList As System.Collections.ArrayList = Nothing) As StorageItem
        Dim si As New StorageItem

        ' These are exact type matches, so subclasses of these controls fall to the last branch.
        If initValue.GetType.Equals(GetType(DropDownList)) Then
            si._value = CType(initValue, DropDownList).SelectedValue
            si._name = GetType(DropDownList).ToString & "~" & CType(initValue, DropDownList).ID & "~" & CType(initValue, DropDownList).Page.GetType().ToString
        ElseIf initValue.GetType.Equals(GetType(CheckBox)) Then
            si._name = GetType(CheckBox).ToString & "~" & CType(initValue, CheckBox).ID & "~" & CType(initValue, CheckBox).Page.GetType().ToString
            si._value = CType(initValue, CheckBox).Checked
        ElseIf initValue.GetType.Equals(GetType(JSCalendar.JSCalendarControl)) Then
            si._name = GetType(JSCalendar.JSCalendarControl).ToString & "~" & CType(initValue, JSCalendar.JSCalendarControl).ID & "~" & CType(initValue, JSCalendar.JSCalendarControl).Page.GetType().ToString
            Dim dt As DateTime

            Try
                ' The date text is kept only if it parses; otherwise an empty value is stored.
                dt = DateTime.Parse(CType(initValue, JSCalendar.JSCalendarControl).Date)
                si._value = CType(initValue, JSCalendar.JSCalendarControl).Date
            Catch ex As Exception
                si._value = ""
            End Try

        Else
            Dim i As Integer
            ' For other objects, the name uses the given ID, and the value joins the list items
            ' with each one prefixed by "~". For example, a and b give "~a~b", and a Nothing list
            ' leaves the value empty.
            si._name = "tvTasks" & "~" & ctrlID & "~" & initValue.GetType.ToString
            si._value = ""

            Try
                For i = 0 To ArrList.Count - 1
                    si._value = si._value & "~" & ArrList.Item(i)
                Next
            Catch
            End Try
        End If

        Return si
    End Function

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property Value() As Object
        Get
            Return _value
        End Get
        Set(ByVal Value As Object)
            _value = Value
        End Set
    End Property
    Private _name As String
    Private _value As Object
End Class
