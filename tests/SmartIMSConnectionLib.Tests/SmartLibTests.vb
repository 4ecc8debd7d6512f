Imports DevExpress.XtraGrid.Views.Grid

Public Class SmartLibTests

    ''' <summary>
    ''' Each caption is set to "old " plus the name, so the test can see whether it was replaced.
    ''' </summary>
    Private Shared Function MakeTable(ParamArray aColumns As String()) As DataTable
        Dim dt As New DataTable
        For Each name In aColumns
            dt.Columns.Add(name).Caption = "old " & name
        Next
        Return dt
    End Function

    <Fact>
    Public Sub CaptionsBecomeColumnNamesInTableAndGrid()
        Dim dt = MakeTable("Code", "Name")
        SmartLib.DBMakeDataTableCaptionAsColumn(dt)
        Assert.Equal({"Code", "Name"}, {dt.Columns(0).Caption, dt.Columns(1).Caption})

        Dim gv As New GridView
        gv.Columns.AddField("Code").Caption = "x"
        gv.Columns.AddField("Name").Caption = "y"
        ' GridOnly has no column in the table, so its caption must stay as it is.
        gv.Columns.AddField("GridOnly").Caption = "kept"
        SmartLib.DBMakeGridViewCaptionAsColumnName(gv, dt)
        Assert.Equal({"Code", "Name", "kept"}, {gv.Columns("Code").Caption, gv.Columns("Name").Caption, gv.Columns("GridOnly").Caption})
    End Sub

    <Fact>
    Public Sub CopyTakesSharedColumnsOnlyAndReplacesDestinationRows()
        Dim source = MakeTable("A", "B")
        source.Rows.Add("a1", "b1")
        source.Rows.Add("a2", "b2")
        ' Accepting changes leaves the source rows Unchanged, so the Added state checked below
        ' comes from the copy and not from the source.
        source.AcceptChanges()
        Dim destination = MakeTable("B", "C")
        destination.Columns("C").DefaultValue = "c"
        ' This old row must be removed by the copy, since the count afterwards is 2, not 3.
        destination.Rows.Add("old", "old")

        SmartLib.DBCopyDataTableToDataTableWithColumnExists(source, destination)

        Assert.Equal(2, destination.Rows.Count)
        ' Only B exists in both tables, so A is dropped and C takes its DefaultValue "c".
        Assert.Equal({"b1", "c", "b2", "c"}, {destination.Rows(0)("B"), destination.Rows(0)("C"), destination.Rows(1)("B"), destination.Rows(1)("C")})
        Assert.All(destination.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(DataRowState.Added, r.RowState))
    End Sub

    <Fact>
    Public Sub HasChangesSeesAddedDeletedAndModifiedRowsOnly()
        ' Nothing counts as no changes.
        Assert.False(SmartLib.HasChanges(Nothing))
        Dim ds As New DataSet
        Dim dt = ds.Tables.Add()
        dt.Columns.Add("A")
        dt.Columns.Add("B")
        Assert.False(SmartLib.HasChanges(ds))
        dt.Rows.Add("a", DBNull.Value)
        Assert.True(SmartLib.HasChanges(ds))
        ds.AcceptChanges()
        Assert.False(SmartLib.HasChanges(ds))
        dt.Rows(0)("A") = "a"
        ' Writing the value the row already holds must not count as a change.
        Assert.False(SmartLib.HasChanges(ds))
        ' Changing DBNull to "b" is a real edit, so it counts.
        dt.Rows(0)("B") = "b"
        Assert.True(SmartLib.HasChanges(ds))
        ds.AcceptChanges()
        dt.Rows(0).Delete()
        ' A deleted row counts as a change.
        Assert.True(SmartLib.HasChanges(ds))
    End Sub

    <Fact>
    Public Sub CodesAndDates()
        ' The value 9 is outside the named members and still maps to "R", the same code as Report.
        Assert.Equal({"S", "P", "Q", "R", "R"}, {SmartLib.GetSystemObjectType(SmartLib.SystemObjectType.Screen),
                     SmartLib.GetSystemObjectType(SmartLib.SystemObjectType.Process),
                     SmartLib.GetSystemObjectType(SmartLib.SystemObjectType.Enquiry),
                     SmartLib.GetSystemObjectType(SmartLib.SystemObjectType.Report),
                     SmartLib.GetSystemObjectType(CType(9, SmartLib.SystemObjectType))})
        Assert.Equal({"Y", "N"}, {SmartLib.ConvertBooleanToYN(True), SmartLib.ConvertBooleanToYN(False)})
        Assert.Equal(New Date(3000, 1, 1), SmartLib.SmartMaxDate())
        Assert.Equal(New Date(1899, 1, 1), SmartLib.SmartMinDate())
    End Sub

End Class
