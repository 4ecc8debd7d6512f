Imports System.Windows.Forms
Imports DevExpress.XtraEditors

Public Class SampleForm
    Inherits XtraForm
End Class

''' <summary>Opens real windows under Xvfb; a modal box or dialog is closed by a timer.</summary>
Public Class WindowsTests
    Implements IDisposable

    ''' <summary>
    ''' The MDI container is shown for each test and closed in Dispose, so no child form carries
    ''' over into another test.
    ''' </summary>
    Private ReadOnly FParent As New XtraForm With {.IsMdiContainer = True}

    Public Sub New()
        FParent.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        FParent.Close()
    End Sub

    ''' <summary>Closes, from inside the modal loop, the first open form with this caption or type; returns it.</summary>
    Private Shared Function CloseWhenShown(aWanted As Func(Of Form, Boolean), aShow As Action) As Form
        Dim closed As Form = Nothing
        ' A Windows Forms timer ticks on the UI thread, so it keeps firing inside the modal loop
        ' that aShow enters.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   closed = Application.OpenForms.Cast(Of Form).FirstOrDefault(aWanted)
                                   ' The timer keeps polling every 100 ms until a matching form is
                                   ' open.
                                   If closed Is Nothing Then Return
                                   ' The timer is stopped before the form is closed, so later
                                   ' ticks cannot find and close another form.
                                   timer.Stop()
                                   closed.Close()
                               End Sub
        timer.Start()
        ' This blocks until the modal form or box is closed by the timer.
        aShow()
        timer.Dispose()
        ' If no matching form ever appeared, this returns Nothing, which the tests check with
        ' Assert.NotNull.
        Return closed
    End Function

    <Fact>
    Public Sub ChildFormShowsInsideItsParent()
        Dim child As New SampleForm
        ' CallMDI makes the given form a child of the parent and shows it.
        SmartLib.CallMDI(FParent, child)
        Assert.Same(FParent, child.MdiParent)
        Assert.True(child.Visible)
    End Sub

    <Fact>
    Public Sub FormsOpenByTheirFullNameInAnyCase()
        ' The full type name, given here in mixed case, still resolves to SampleForm.
        SmartLib.CallMDI(FParent, "smartimsconnectionlib.TESTS.sampleform")
        Assert.IsType(Of SampleForm)(FParent.MdiChildren.Single())

        ' Checking Modal tells the dialog apart from the MDI child SampleForm that is still open
        ' from the line above.
        Dim dialog = CloseWhenShown(Function(f) TypeOf f Is SampleForm AndAlso f.Modal, Sub() SmartLib.CallFormAsDialog("SmartIMSConnectionLib.Tests.SampleForm"))
        Assert.NotNull(dialog)
    End Sub

    <Fact>
    Public Sub UnknownFormNameShowsTheBoxAndOpensNothing()
        ' An unknown name shows a modal box titled "Form not found", which the helper closes.
        Dim box = CloseWhenShown(Function(f) f.Text = "Form not found", Sub() SmartLib.CallMDI(FParent, "SmartIMSConnectionLib.Tests.NoSuchForm"))
        Assert.NotNull(box)
        Assert.Empty(FParent.MdiChildren)

        ' CallFormAsDialog shows the same box when the name does not match a form.
        Assert.NotNull(CloseWhenShown(Function(f) f.Text = "Form not found", Sub() SmartLib.CallFormAsDialog("NoSuchForm")))
    End Sub

    <Fact>
    Public Sub AllChildrenAreMinimizedMaximizedRestoredAndClosed()
        SmartLib.CallMDI(FParent, New SampleForm)
        SmartLib.CallMDI(FParent, New SampleForm)
        ' MDI keeps one child maximized at a time: maximizing the next restores the one before.
        SmartLib.MaximizeAllMDI(FParent)
        Assert.Contains(FormWindowState.Maximized, FParent.MdiChildren.Select(Function(f) f.WindowState))
        SmartLib.MinimizeAllMDI(FParent)
        ' Minimizing applies to every child, unlike maximizing.
        Assert.All(FParent.MdiChildren, Sub(f) Assert.Equal(FormWindowState.Minimized, f.WindowState))
        SmartLib.RestoreAllMDI(FParent)
        Assert.All(FParent.MdiChildren, Sub(f) Assert.Equal(FormWindowState.Normal, f.WindowState))
        SmartLib.CloseAllMDI(FParent)
        ' CloseAllMDI leaves the parent with no children.
        Assert.Empty(FParent.MdiChildren)
    End Sub

End Class
