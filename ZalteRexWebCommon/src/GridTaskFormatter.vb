''' <summary>
''' Colors a DataGridItem's background by a numeric type code through IFormatter.FormatObject; the
''' second FormatObject implementation does nothing.
''' </summary>
Public Class GridTaskFormatter
    Implements IFormatter

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub Format(ByVal aiType As Integer, ByRef aObj As Object) Implements IFormatter.FormatObject
        Dim loItem As System.Web.UI.WebControls.DataGridItem = Nothing
        ' Any other object leaves loItem as Nothing, so codes 2 to 6 then throw on the BackColor
        ' assignment.
        If TypeOf aObj Is System.Web.UI.WebControls.DataGridItem Then
            loItem = CType(aObj, System.Web.UI.WebControls.DataGridItem)
        End If
        ' Codes outside 2 to 6 leave the row's color unchanged.
        Select Case aiType
            Case 2
                loItem.BackColor = Drawing.Color.White
            Case 3
                loItem.BackColor = Drawing.Color.AliceBlue
            Case 4
                loItem.BackColor = Drawing.Color.LightGreen
            Case 5
                loItem.BackColor = Drawing.Color.Cornsilk
            Case 6
                loItem.BackColor = Drawing.Color.Honeydew
        End Select
    End Sub
    ''' <summary>
    ''' Empty body, so calling this has no effect.
    ''' </summary>
    Public Sub FormatObject(ByRef aObj As Object, ByRef aObjSrc As Object) Implements IFormatter.FormatObject
    End Sub

End Class
