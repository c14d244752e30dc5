' Builds a list of locations for the user to tick, and turns those ticks into SelectedFolders when
' the user confirms. Window_Loaded fills dvItems with four named special locations, then one
' FolderView per logical drive, and binds dvItems to tvinc. Button2 walks these roots to rebuild
' the selection. Closing is cancelled and the window only hidden, so one instance and its
' selection last between showings.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' Interaction logic for LocationSelect.xaml
''' </summary>
Partial Public Class LocationSelect
    Private dvItems As New ObservableCollection(Of Object)
    ''' <summary>
    ''' Each entry pairs a path with -1 for a fully ticked location, or 0 for a folder kept only to
    ''' reach ticked children below it.
    ''' </summary>
    Public SelectedFolders As New List(Of KeyValuePair(Of String, Integer))
    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim newItem As SpecialItem
        newItem = New SpecialItem
        newItem.FullName = "Personal Folders"
        newItem.paths.AddRange(New String() {Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)})
        dvItems.Add(newItem)
        newItem = New SpecialItem
        newItem.FullName = "My Documents"
        newItem.paths.AddRange(New String() {Environment.GetFolderPath(Environment.SpecialFolder.Personal)})
        dvItems.Add(newItem)
        newItem = New SpecialItem
        newItem.FullName = "Temporary Files"
        ' This path comes from the TEMP environment variable, not a special folder, so it is
        ' Nothing when TEMP is unset.
        newItem.paths.AddRange(New String() {Environment.GetEnvironmentVariable("TEMP")})
        dvItems.Add(newItem)
        newItem = New SpecialItem
        newItem.FullName = "Desktop"
        newItem.paths.AddRange(New String() {Environment.GetFolderPath(Environment.SpecialFolder.Desktop)})
        dvItems.Add(newItem)
        For Each item As String In System.IO.Directory.GetLogicalDrives
            Dim fv As New FolderView(item)
            fv.CustomfullName = item
            fv.Icon = "IMGRes/drive.ico"
            dvItems.Add(fv)
        Next
        tvinc.ItemsSource = dvItems

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button2.Click
        ' Cleared first so that confirming twice never leaves duplicate entries.
        SelectedFolders.Clear()
        For Each item As Object In dvItems
            If TypeOf (item) Is FolderView Then
                addFV(CType(item, FolderView))
            ElseIf TypeOf (item) Is SpecialItem Then
                addSI(CType(item, SpecialItem))
            End If
        Next
        Me.Hide()
    End Sub
    Private Sub addFV(ByRef i As FolderView)
        ' An unticked folder adds nothing and its children are skipped. For example, drive C:
        ' whose checkState is Nothing, with one ticked child, yields (C:, 0) then (child, -1).
        If i.checkState = True Then
            SelectedFolders.Add(New KeyValuePair(Of String, Integer)(i.FullPath, -1))
        ElseIf IsNothing(i.checkState) Then
            SelectedFolders.Add(New KeyValuePair(Of String, Integer)(i.FullPath, 0))
            For Each CHILD As FolderView In i.children
                addFV(CHILD)
            Next
        End If
    End Sub
    Private Sub addSI(ByRef i As SpecialItem)
        If i.isChecked = True Then
            For Each [lib] As String In i.paths
                SelectedFolders.Add(New KeyValuePair(Of String, Integer)([lib], -1))
            Next
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button1.Click
        ' Hides without rebuilding, so SelectedFolders keeps the result of the last confirm.
        Me.Hide()
    End Sub

    Private Sub LocationSelect_Closed(sender As Object, e As EventArgs) Handles Me.Closed

    End Sub

    Private Sub LocationSelect_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Me.Hide()
    End Sub
End Class
