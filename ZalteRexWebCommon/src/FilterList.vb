' Binds a page's filter controls to a Filter, with each control registered under a field index.
' When the page reports data, it rebuilds every drop-down's choices, restores saved selections,
' copies them into the Filter and applies the resulting row filter to the table's default view.
' When the page signals a filter change, each control's current value is written to the page's
' storage and saved, so the next data load restores it. Without an inner filter, only the Load
' handler is attached.
Imports System.Web.UI.WebControls

Public Class FilterList
    Public Delegate Function GetFilterValuesDelegate() As System.Collections.SortedList

    ''' <summary>
    ''' Maps field index to control. Registering the same index twice throws from Hashtable.Add.
    ''' </summary>
    Private _filterList As New Hashtable
    ''' <summary>
    ''' Maps field index to an optional delegate that supplies a drop-down's items in place of the
    ''' data table.
    ''' </summary>
    Private _callbackList As New Hashtable
    Private _page As DataListPage
    Private _innerFilter As Filter

    Public Sub New(ByVal srcPage As DataListPage, ByVal innerFilter As Filter)
        _page = srcPage
        _innerFilter = innerFilter
        AddHandler _page.Load, AddressOf page_Load

        If Not _innerFilter Is Nothing Then
            AddHandler _page.DataGot, AddressOf page_DataGot
            AddHandler _page.FilterValueChanged, AddressOf page_FilterValueChanged
        End If
    End Sub

    ''' <summary>
    ''' Scans item values one by one, so each value appears only once in a drop-down.
    ''' </summary>
    Private Function CheckUnique(ByVal ddList As DropDownList, ByVal checkValue As String) As Boolean
        Dim ddItem As ListItem
        For Each ddItem In ddList.Items
            If ddItem.Value = checkValue Then
                Return False
            End If
        Next
        Return True
    End Function

#Region " Event handlers "
    Private Sub page_Load(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ' update filters' lookup datasources
    Private Sub page_DataGot(ByVal sender As Object, ByVal e As DataGotEventArgs)
        ' Storage is loaded before the lists are rebuilt so that PopulateControls below can
        ' restore each control's saved selection.
        Dim dt As DataTable = e.DataTable

        _page.Storage.Load()

        ' update lookups
        Dim dict As DictionaryEntry
        Dim displayValueField, dataValueField As String

        ' clear lookup lists
        Dim ctrl As WebControl
        For Each ctrl In _filterList.Values
            If ctrl.GetType.Equals(GetType(DropDownList)) Then
                With CType(ctrl, DropDownList)
                    .Items.Clear()
                    ' "0" is the no-filter value; a drop-down left on it sets nothing in the
                    ' Filter.
                    .Items.Add(New ListItem("All", "0"))
                End With
            End If
        Next


        For Each dict In _filterList
            dataValueField = _innerFilter.GetValueFieldNameByIndex(CInt(dict.Key))
            displayValueField = _innerFilter.GetDisplayFieldNameByIndex(CInt(dict.Key))
            ctrl = CType(dict.Value, WebControl)


            If ctrl.GetType.Equals(GetType(DropDownList)) Then
                Dim cb As DropDownList
                Dim defvalBoolean As Boolean, defvalstring As String, defValFilt As String
                cb = CType(ctrl, DropDownList)
                _innerFilter.GetDefaultValue(CInt(dict.Key), defvalBoolean, defvalstring, defValFilt)

                ' if callback method is set - get values from it,
                ' otherwise take values from datatable
                If _callbackList.ContainsKey(dict.Key) Then
                    Dim cBack As GetFilterValuesDelegate = CType(_callbackList(dict.Key), FilterList.GetFilterValuesDelegate)
                    If Not cBack Is Nothing Then
                        Dim keyComboboxItems As System.Collections.SortedList
                        keyComboboxItems = cBack.Invoke()
                        ' The callback path clears the list again, so its items replace the All
                        ' entry. Keys become item values, and the mapped values become the item
                        ' text.
                        cb.Items.Clear()
                        Dim dk As Object
                        For Each dk In keyComboboxItems.Keys
                            cb.Items.Add(New ListItem(CStr(keyComboboxItems(dk)), CStr(dk)))
                        Next
                    End If

                Else
                    Dim dr As DataRow
                    For Each dr In dt.Rows
                        ' Distinct non-null values become items. When a default applies, a value
                        ' equal to the default, or a null, is shown once as the default filter
                        ' value instead. For example, AssignedTo names "ann", null and "" give
                        ' All, ann, Unassigned.
                        If Not IsDBNull(dr(dataValueField)) Then
                            ' Compare to the existing values
                            If (CheckUnique(cb, CStr(dr(dataValueField)))) Then
                                If Not defvalBoolean Then
                                    cb.Items.Add(New ListItem(CStr(dr(displayValueField)), CStr(dr(dataValueField))))
                                Else
                                    If Trim(CStr(dr(dataValueField))) = defvalstring Then
                                        If CheckUnique(cb, defValFilt) Then
                                            cb.Items.Add(New ListItem(defValFilt, defValFilt))
                                        End If
                                    Else
                                        cb.Items.Add(New ListItem(CStr(dr(displayValueField)), CStr(dr(dataValueField))))
                                    End If
                                End If
                            End If
                        Else
                            If defvalBoolean Then
                                If CheckUnique(cb, defValFilt) Then
                                    cb.Items.Add(New ListItem(defValFilt, defValFilt))
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            ' populating filter conditions
            _page.Storage.PopulateControls(ctrl)
            If ctrl.GetType.Equals(GetType(DropDownList)) Then
                Dim cb As DropDownList = CType(ctrl, DropDownList)
                If cb.SelectedValue <> "0" Then
                    ' Only non-"0" selections are stored, and they are stored as strings;
                    ' otherwise an earlier value in the slot stays.
                    _innerFilter.FilterVal(CType(dict.Key, Integer)) = cb.SelectedValue
                End If
            ElseIf ctrl.GetType.Equals(GetType(JSCalendar.JSCalendarControl)) Then
                Dim dd As JSCalendar.JSCalendarControl = CType(ctrl, JSCalendar.JSCalendarControl)
                If CStr(dd.Date).Trim.Length > 0 Then
                    ' A calendar with a blank date leaves its slot untouched.
                    _innerFilter.FilterVal(CType(dict.Key, Integer)) = dd.Date
                End If
            End If
        Next

        ' The existing RowFilter is passed as the source condition, so the filter's clauses are
        ' ANDed onto it.
        dt.DefaultView.RowFilter = _innerFilter.FilterString(dt.DefaultView.RowFilter)
    End Sub

    ' update the storage
    Private Sub page_FilterValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim dict As DictionaryEntry
        Dim si As StorageItem
        ' filling storage with controls' values
        For Each dict In _filterList
            ' Each control becomes a name/value pair keyed by control type, ID and page type.
            si = StorageItem.FromControl(dict.Value, , Nothing)
            _page.Storage.AddItem(si)
        Next

        _page.Storage.Save()
    End Sub
#End Region

    Public Sub AddFilter(ByVal filterControl As WebControl, ByVal filterIndex As Integer)
        _filterList.Add(filterIndex, filterControl)
    End Sub

    Public Sub AddFilter(ByVal filterControl As WebControl, ByVal filterIndex As Integer, ByVal getFilterValuesMethod As GetFilterValuesDelegate)
        AddFilter(filterControl, filterIndex)
        _callbackList.Add(filterIndex, getFilterValuesMethod)
    End Sub
End Class
