#Region " Code from TimeTracker Professional"
''' <summary>
''' Trims user query results to the licensed user and customer counts by deleting rows from the
''' returned DataSet.
''' </summary>
Public Class PostProcessHandler1
    Public provider As Solvetix.Core.Data.IDataProvider

    ''' <summary>
    ''' Shared, so it is resolved once per process on first construction and later instances reuse
    ''' it even if the license files change. If Protector throws, the field stays Nothing and the
    ''' next construction tries again.
    ''' </summary>
    Private Shared featureProt As IProtector = Nothing
    Sub New()

        If featureProt Is Nothing Then
            Dim ft As New FeatureProtector()
            featureProt = ft.Protector
        End If
        ' Reading MaxUsers forces the license lookup now, and any failure here is ignored.
        Try
            Dim MaxUsers As Integer
            MaxUsers = featureProt.MaxUsers
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Walks the view in order, adding every UserID but counting only enabled rows. It stops once
    ''' _maxrows enabled users have been added, so disabled users before that point are kept as
    ''' well. For example, with _maxrows = 2 and Enabled flags F,T,F,T,T, the first four rows are
    ''' kept. A value of 0 or less, such as -1 from MaxCustomerCount, keeps no one.
    ''' </summary>
    Private Sub SelectUsers(ByRef _userlist As ArrayList, ByRef _dv As DataView, ByVal _maxrows As Integer)
        Dim nrOfRows As Integer = 0
        Dim i As Integer
        If _maxrows <= 0 Then
            Exit Sub
        End If

        For i = 0 To _dv.Count - 1
            If CBool(_dv.Item(i)("Enabled")) Then
                nrOfRows = nrOfRows + 1
            End If
            _userlist.Add(_dv.Item(i)("UserID"))
            If nrOfRows >= _maxrows Then
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies only when the first table has an Enabled column. Non-customer users sorted by RoleID
    ''' are capped at MaxUsers, customer-role users at MaxCustomers, and every row not selected is
    ''' deleted.
    ''' </summary>
    Public Sub PostProcessDataSet(ByRef ds As DataSet)
        Dim MaxUsers As Integer
        Dim cCustomers As Integer
        Dim NumRows As Integer = 0
        If ds.Tables.Count = 0 Then
            Exit Sub
        End If
        If Not ds.Tables(0).Columns.Contains("Enabled") Then
            Exit Sub
        End If
        NumRows = ds.Tables(0).Rows.Count

        Try
            MaxUsers = featureProt.MaxUsers
        Catch ex As Exception
            ' If the limit cannot be read, it becomes 0, which removes every user in that group.
            MaxUsers = 0
        End Try
        Try
            cCustomers = featureProt.MaxCustomers
        Catch
            cCustomers = 0
        End Try

        Try
            Dim bOK As Boolean
            Dim dv As New DataView(ds.Tables(0))
            ' Rows whose RoleName is null match neither filter, so they are never selected and are
            ' removed. A missing RoleName column raises EvaluateException, which leaves the table
            ' untouched.
            dv.RowFilter = "RoleName <> 'Customer - Limited Access'"
            dv.Sort = "RoleID"
            Dim allowUsers As New ArrayList()
            SelectUsers(allowUsers, dv, MaxUsers)
            dv.RowFilter = "RoleName = 'Customer - Limited Access'"
            SelectUsers(allowUsers, dv, cCustomers)

            Dim i As Integer
            ' RemoveAt shifts the later rows, so the scan restarts from the top after each
            ' deletion until a full pass removes nothing.
            Do
                bOK = True
                For i = 0 To ds.Tables(0).Rows.Count - 1
                    If Not allowUsers.Contains(ds.Tables(0).Rows(i).Item("UserID")) Then
                        ds.Tables(0).Rows.RemoveAt(i)

                        bOK = False
                        Exit For
                    End If
                Next
            Loop While Not bOK
        Catch ex As EvaluateException

        End Try

    End Sub

    Public Function IsPostProcessingRequired(ByVal cmdText As String) As Boolean
        ' The comparison is case-insensitive. A match must start after position 0, which a query
        ' beginning with SELECT always satisfies.
        Return cmdText.ToLower.IndexOf("from tt_users", 0, cmdText.Length) > 0
    End Function

End Class
#End Region
