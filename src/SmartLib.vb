' Shared helpers for a DevExpress WinForms program: opening forms as MDI children or modal
' dialogs, either from an instance or from a type name resolved by reflection; changing the window
' state of every MDI child at once; DataTable and grid caption setup and copying rows between
' tables by matching column names; mapping an object-type enum to a one-letter code; fixed date
' bounds; opening a URL; and detecting unsaved DataSet edits. The class holds no fields, so the
' members are independent and need no call order.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports System.Drawing
Imports System.Windows.Forms

Public Class SmartLib

#Region "Form MDI"

    Public Shared Sub CallMDI(ByVal fParentForm As XtraForm, ByVal fChildForm As XtraForm)

        ' Assigning MdiParent before Show makes the child open inside the parent's client area.
        ' The parent must be an MDI container.
        fChildForm.MdiParent = fParentForm
        fChildForm.Show()

    End Sub

    Public Shared Sub CallMDI(ByVal fParentForm As XtraForm, ByVal strFormName As String)

        Try

            Dim asm As System.Reflection.Assembly
            Dim fChildForm As XtraForm

            ' This is the assembly of the method that called CallMDI, so the form type must live
            ' in that caller's assembly.
            asm = System.Reflection.Assembly.GetCallingAssembly()

            ' Lookup ignores case and searches only the calling program's assembly, so the name
            ' must include the namespace; an unknown name yields Nothing and the next line throws
            ' the NullReferenceException caught below.
            fChildForm = asm.CreateInstance(strFormName, True)

            fChildForm.MdiParent = fParentForm
            fChildForm.Show()

        Catch exNull As NullReferenceException

            MessageBox.Show("Invalid Form name.", "Form not found")

        Catch ex As Exception

            ' Other failures, such as a named type that is not an XtraForm, show the full
            ' exception text instead.
            MessageBox.Show(ex.ToString)

        End Try

    End Sub

    Public Shared Sub CloseAllMDI(ByVal fParentForm As XtraForm)

        ' Closing inside the loop does not disturb it, because MdiChildren returns a fresh array.
        ' The same pattern serves the minimize, maximize and restore helpers below.
        For Each fChildForm As XtraForm In fParentForm.MdiChildren

            fChildForm.Close()

        Next

    End Sub

    Public Shared Sub MinimizeAllMDI(ByVal fParentForm As XtraForm)

        For Each fChildForm As XtraForm In fParentForm.MdiChildren

            fChildForm.WindowState = FormWindowState.Minimized

        Next

    End Sub

    Public Shared Sub MaximizeAllMDI(ByVal fParentForm As XtraForm)

        For Each fChildForm As XtraForm In fParentForm.MdiChildren

            fChildForm.WindowState = FormWindowState.Maximized

        Next

    End Sub

    Public Shared Sub RestoreAllMDI(ByVal fParentForm As XtraForm)

        For Each fChildForm As XtraForm In fParentForm.MdiChildren

            fChildForm.WindowState = FormWindowState.Normal

        Next

    End Sub

#End Region

#Region "Form Dialog"

    Public Shared Sub CallFormAsDialog(ByVal strFormName As String)

        Try

            Dim asm As System.Reflection.Assembly
            Dim fChildForm As XtraForm

            asm = System.Reflection.Assembly.GetCallingAssembly()

            ' Same lookup and error handling as the name-based CallMDI. ShowDialog blocks until
            ' the form closes, and no owner is set.
            fChildForm = asm.CreateInstance(strFormName, True)

            fChildForm.ShowDialog()

        Catch exNull As NullReferenceException

            MessageBox.Show("Invalid Form name.", "Form not found")

        Catch ex As Exception

            MessageBox.Show(ex.ToString)

        End Try

    End Sub

#End Region

#Region "Database"

    Public Shared Sub DBMakeDataTableCaptionAsColumn(ByRef dt As DataTable)

        For Each col As DataColumn In dt.Columns

            ' Overwrites any existing caption, so bound grids show the raw column names.
            dt.Columns.Item(col.ColumnName).Caption = col.ColumnName

        Next

    End Sub

    Public Shared Sub DBMakeGridViewCaptionAsColumnName(ByRef gv As Views.Grid.GridView, ByRef dt As DataTable)

        For Each col As DataColumn In dt.Columns
            ' Every column of the table must also exist in the view. Otherwise Item returns
            ' Nothing and setting Caption throws.
            gv.Columns.Item(col.ColumnName).Caption = col.ColumnName
        Next

    End Sub

    Public Shared Sub DBCopyDataTableToDataTableWithColumnExists(ByVal dtSource As DataTable, ByVal dtDestination As DataTable)

        Dim drSource, drDestination As DataRow
        Dim col As DataColumn

        ' The destination is emptied first, so it ends up holding only copies of the source rows.
        dtDestination.Rows.Clear()

        For Each drSource In dtSource.Rows
            With dtDestination
                drDestination = .NewRow
                For Each col In dtSource.Columns
                    ' Only columns present in both tables are copied. Destination-only columns
                    ' keep their defaults.
                    If .Columns.Contains(col.ColumnName) AndAlso drDestination(col.ColumnName) IsNot Nothing Then
                        drDestination(col.ColumnName) = drSource(col.ColumnName)
                    End If
                Next
                ' Rows are added in the Added state, so HasChanges on the destination's DataSet
                ' reports True.
                .Rows.Add(drDestination)
            End With
        Next
    End Sub

#End Region

#Region "System Object"

    Public Enum SystemObjectType
        Screen = 1
        Process = 2
        Enquiry = 3
        Report = 4
    End Enum

    Public Shared Function GetSystemObjectType(ByVal enumSystemObjectType As SystemObjectType) As String

        Select Case enumSystemObjectType

            Case SystemObjectType.Screen

                Return "S"

            Case SystemObjectType.Process

                Return "P"

            Case SystemObjectType.Enquiry

                Return "Q"

            Case SystemObjectType.Report

                Return "R"

            Case Else

                ' Any value outside the enum also maps to "R", as Report does; for example, a
                ' value of 9 returns "R".
                Return "R"

        End Select

    End Function

#End Region

#Region "Date handling"

    Public Shared Function SmartMaxDate() As Date

        ' VB date literals are read as month/day/year regardless of the current culture.
        Return #1/1/3000#

    End Function

    Public Shared Function SmartMinDate() As Date

        Return #1/1/1899#

    End Function

#End Region

#Region "General functions"

    Public Shared Sub OpenURL(ByVal URL As String)
        ' The string is passed to Process.Start, and any failure to launch propagates to the
        ' caller.
        System.Diagnostics.Process.Start(URL)
    End Sub

#End Region

#Region "Database update checking"

    Public Shared Function HasChanges(ByVal dataSet As DataSet) As Boolean

        'Check whether dataset is Nothing
        If dataSet Is Nothing Then Return False

        Dim iTbl, iRow, iCol As Integer
        For iTbl = 0 To dataSet.Tables.Count - 1
            For iRow = 0 To dataSet.Tables(iTbl).Rows.Count - 1
                For iCol = 0 To dataSet.Tables(iTbl).Columns.Count - 1
                    ' Added rows have no Original version and Deleted rows have no Current
                    ' version. This test must therefore come before the version comparison below,
                    ' or reading the missing version would throw.
                    If dataSet.Tables(iTbl).Rows(iRow).RowState = DataRowState.Added OrElse dataSet.Tables(iTbl).Rows(iRow).RowState = DataRowState.Deleted Then Return True

                    ' A modified row whose values were set back to the originals, for example "A"
                    ' to "B" to "A", compares equal and is not counted as changed.
                    If dataSet.Tables(iTbl).Rows(iRow).Item(iCol, DataRowVersion.Original).Equals(dataSet.Tables(iTbl).Rows(iRow).Item(iCol, DataRowVersion.Current)) = False Then
                        Return True
                    End If
                Next iCol
            Next iRow
        Next iTbl

        Return False

    End Function

#End Region

    ''' <summary>
    ''' True gives "Y" and False gives "N".
    ''' </summary>
    Public Shared Function ConvertBooleanToYN(ByVal bValue As Boolean) As String
        If bValue Then
            Return "Y"
        End If
        Return "N"
    End Function


End Class
