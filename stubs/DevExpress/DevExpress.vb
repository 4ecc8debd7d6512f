' Stand-in for the DevExpress controls that the library uses: XtraForm is a plain Windows Form,
' and a GridView holds columns found by their field name.
Namespace DevExpress.XtraEditors

    Public Class XtraForm
        Inherits System.Windows.Forms.Form
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Columns

    Public Class GridColumn
        Public Property FieldName As String
        Public Property Caption As String = String.Empty
    End Class

    Public Class GridColumnCollection
        Private ReadOnly FColumns As New List(Of GridColumn)

        ''' <summary>The column bound to the field, or Nothing when the grid has none.</summary>
        Default Public ReadOnly Property Item(aFieldName As String) As GridColumn
            Get
                Return FColumns.Find(Function(c) c.FieldName = aFieldName)
            End Get
        End Property

        Public Function AddField(aFieldName As String) As GridColumn
            Dim column As New GridColumn With {.FieldName = aFieldName}
            FColumns.Add(column)
            Return column
        End Function
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Grid

    Public Class GridView
        Public ReadOnly Property Columns As New Global.DevExpress.XtraGrid.Columns.GridColumnCollection
    End Class

End Namespace
