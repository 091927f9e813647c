''' <summary>
''' Clicking the add-in's toolbar button shows the export dialog, with the ArcMap window as its
''' owner.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub ButtonOpensTheDialogOwnedByArcMap()
        Dim window = StartArcMap(NewFolder())
        Dim dialog = OpenDialog(window)
        Assert.True(dialog.Visible)
        Assert.Same(window, dialog.Owner)
    End Sub
End Class
