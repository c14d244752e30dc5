Imports System.IO
Imports Xunit

' The check-box tree of the Locations dialog, as the dialog's bindings drive it.
Public Class FolderViewTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets a fresh folder under the temp path, created as the field initializes
    ''' and deleted with its contents in Dispose, so the child count sees only the subfolders the
    ''' test made.
    ''' </summary>
    Private ReadOnly root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    <Fact>
    Public Sub ALoadedFolderWithNoSubfolders_CanBeTickedAndUnticked()
        Dim leaf As New FolderView(root)
        leaf.isLoaded = True
        leaf.checkState = True
        Assert.True(leaf.checkState)
        leaf.checkState = False
        Assert.False(leaf.checkState)
    End Sub

    <Fact>
    Public Sub Ticks_GoDownToChildren_AndUpAsPartialOrFull()
        Directory.CreateDirectory(Path.Combine(root, "a"))
        Directory.CreateDirectory(Path.Combine(root, "b"))
        Dim folder As New FolderView(root)
        folder.isLoaded = True
        Assert.Equal(2, folder.children.Count)
        ' With one of the two subfolders ticked, the parent reads Nothing, the partial state.
        ' Ticking the second makes it True, and unticking the parent then clears every child.
        folder.children(0).checkState = True
        Assert.Null(folder.checkState)
        folder.children(1).checkState = True
        Assert.True(folder.checkState)
        folder.checkState = False
        Assert.All(folder.children, Sub(child) Assert.False(child.checkState))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub
End Class
