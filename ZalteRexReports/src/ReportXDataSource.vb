' Combines several named report data sources into one DataSet. Child sources are registered by
' name. GetDataInt then gets each child's table, runs it through SQLDataCommandHelper.Clone,
' renames it to its registration name and adds it to the shared DataSet, returning the first
' table. The composite defines no fields or parameters of its own.
Imports System.Web.UI.WebControls
Imports ZalteRex.Common
Imports Solvetix.Core.Data

Public Class ReportDataSourceCollection
    Inherits System.Collections.Hashtable

    Public Sub Add(ByVal dataSourceName As String, ByVal dataSource As ReportDataSource)
        MyBase.Add(dataSourceName, dataSource)
    End Sub

    Default Public Shadows Property Item(ByVal dataSourceName As String) As ReportDataSource
        Get
            Return CType(MyBase.Item(dataSourceName), ReportDataSource)
        End Get
        Set(ByVal Value As ReportDataSource)
            MyBase.Item(dataSourceName) = Value
        End Set
    End Property
End Class


Public Class ReportXDataSource
    Inherits ReportDataSource

    Private _reps As New ReportDataSourceCollection
    Private _ds As New DataSet

    Public ReadOnly Property DataSources() As ReportDataSourceCollection
        Get
            Return _reps
        End Get
    End Property

    Public ReadOnly Property Dataset() As DataSet
        Get
            Return _ds
        End Get
    End Property

    Public Sub AddDataSource(ByVal dataSourceName As String, ByVal DataSource As ReportDataSource)
        ' Hashtable.Add throws when the name is already registered.
        _reps.Add(dataSourceName, DataSource)
    End Sub

    Protected Overrides Sub FillFieldDescriptions()
    End Sub

    Protected Overrides Sub FillParameters()
    End Sub

    ''' <summary>
    ''' Returns the same collection as DataSources.
    ''' </summary>
    Public ReadOnly Property DataSourceList() As ReportDataSourceCollection
        Get
            Return _reps
        End Get
    End Property

    Protected Overrides Function GetDataInt() As DataTable
        Dim e As System.Collections.IEnumerator = _reps.GetEnumerator
        Dim de As DictionaryEntry
        Dim dt, dtClone As DataTable
        ' Hashtable enumeration does not follow insertion order, so the order of AddDataSource
        ' calls does not decide which child's table ends up at index 0.
        While e.MoveNext
            de = e.Current
            dt = DirectCast(de.Value, ReportDataSource).GetData.Table
            dtClone = SQLDataCommandHelper.Clone(dt)
            dtClone.TableName = CStr(de.Key)
            _ds.Tables.Add(dtClone)
        End While
        ' With no child sources the DataSet has no tables, and this index throws.
        Return _ds.Tables(0)
    End Function
End Class
