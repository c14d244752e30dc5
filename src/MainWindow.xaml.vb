' Drives the main search window: it turns the filter controls into Match filters, starts a
' FlexSearch over the folders picked in LocationSelect with wildcard patterns for the chosen file
' kind, and streams results into the bound files collection. FlexSearch reports through three
' callbacks (results, progress, done), and each of them posts its work to the Dispatcher so UI
' changes run on the UI thread. While a search runs, the options grid is disabled and the start
' button doubles as a stop button that sets FS.done; doneInvoke restores both. On load a Licensing
' object is created, and its callback may open the licence window and then fills the version
' label, which becomes an update link when an update address is present. The results grid's
' context menu and row double-click open, reveal or delete the selected files.
Imports System.ComponentModel
Imports System.Threading
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Navigation
Imports System.Windows.Media
Partial Public Class MainWindow
    Delegate Sub DelegateUpdateGui(ByVal lst As List(Of String)) 'our delegate for safe updates
    ''' <summary>
    ''' Replaced by a new FlexSearch on every search start; the stop button and the Unloaded handler
    ''' reach the running search through it.
    ''' </summary>
    Dim FS As FlexSearch
    ''' <summary>
    ''' Cleared and refilled from LocSelect.SelectedFolders at each search start, so it is empty
    ''' when the folder dialog was never opened or after a reset.
    ''' </summary>
    Dim locations As List(Of KeyValuePair(Of String, Integer)) = New List(Of KeyValuePair(Of String, Integer))
    Dim exclude As List(Of String) = New List(Of String)
    Dim LocSelect As LocationSelect
    ''' <summary>
    ''' Rebuilt from the checkboxes, size box and date picker on each search start; each entry pairs
    ''' a Match with the file property it applies to.
    ''' </summary>
    Dim filters As List(Of KeyValuePair(Of Match, Search_Locations)) = New List(Of KeyValuePair(Of Match, Search_Locations))
    Dim tmrUpdate As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Bound as the results grid's ItemsSource; only updInvoke adds to it and only the delete menu
    ''' removes from it.
    ''' </summary>
    Dim files As System.Collections.ObjectModel.ObservableCollection(Of FileInformation) = New ObservableCollection(Of FileInformation)
    Dim License As Licensing
    Dim licwin As LicenceWindow
    Dim UPDATE_URI As String = ""
    Private Delegate Sub ShowLicwInDel()

    Public Sub New()
        InitializeComponent()
        AddHandler Loaded, AddressOf Window_Loaded
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' The constructor receives done_cb as its completion callback, so licence checking and the
        ' version label both wait for Licensing.
        License = New Licensing(AddressOf done_cb)
    End Sub

    Private Sub cmdStartSearch_Click(sender As Object, e As RoutedEventArgs) Handles cmdStartSearch.Click
        If cmdStartSearch.Content.ToString.ToLower.Contains("stop") Then
            ' Setting done asks the running search to stop. The caption keeps "stop" until doneInvoke
            ' resets it when the done callback arrives, so no new search starts while this one still
            ' runs.
            FS.done = True
            cmdStartSearch.Content = "Stopping..."
        Else
            'prepare search locations
            filters.Clear()
            files.Clear()
            changeGRPState(False)
            ' Re-enabled after the group is disabled so the same button can still be clicked to
            ' stop the search.
            cmdStartSearch.IsEnabled = True
            cmdStartSearch.Content = "Stop Search"
            'apply filters
            If chkFileName.IsChecked Then
                filters.Add(New KeyValuePair(Of Match, Search_Locations)(New Match(DataTypeMatch.m_string, MatchT.Contains, txtFilenameKW.Text, False), Search_Locations.Title))
            End If
            If chkContent.IsChecked Then
                filters.Add(New KeyValuePair(Of Match, Search_Locations)(New Match(DataTypeMatch.m_string, MatchT.Contains, txtContentKW.Text, False), Search_Locations.Content))
            End If
            Dim sizeValue As Long
            ' The size filter is added only for a positive whole number; empty, zero, negative or
            ' non-numeric text adds no size filter.
            If Long.TryParse(txtSize.Text, sizeValue) AndAlso sizeValue > 0 Then
                If cmbFileSize.SelectedItem.Equals(cbiLarger) Then
                    ' The unit index scales by powers of 1000: for example, 5 with index 2 gives 5
                    ' * 1000^2 = 5,000,000.
                    filters.Add(New KeyValuePair(Of Match, Search_Locations)(New Match(DataTypeMatch.m_double, MatchT.Higher, sizeValue * Math.Pow(1000, cmbSizeUnit.SelectedIndex), False), Search_Locations.Filesize))
                Else
                    filters.Add(New KeyValuePair(Of Match, Search_Locations)(New Match(DataTypeMatch.m_double, MatchT.Lower, sizeValue * Math.Pow(1000, cmbSizeUnit.SelectedIndex), False), Search_Locations.Filesize))
                End If
            End If
            Dim DateSelect As Integer
            ' Each case is chosen by comparing the selected item's hash code with that of each
            ' ComboBoxItem; if none matches, DateSelect keeps its default of 0.
            Select Case cmbDate.SelectedItem.GetHashCode
                Case cbiLastAccessed.GetHashCode
                    DateSelect = Search_Locations.LastAccessTime
                Case cbiLastModified.GetHashCode
                    DateSelect = Search_Locations.DateModified
                Case cbiCreated.GetHashCode
                    DateSelect = Search_Locations.DateCreated
            End Select
            Dim DateCompare As Integer
            Select Case cmbDateCompare.SelectedItem.GetHashCode
                Case cbiAfter.GetHashCode
                    DateCompare = MatchT.Higher
                Case cbiBefore.GetHashCode
                    DateCompare = MatchT.Lower
            End Select
            ' The date filter is added only when a date is picked, and it uses whichever date
            ' field and comparison were chosen above.
            If Not IsNothing(dpDate.SelectedDate) Then
                filters.Add(New KeyValuePair(Of Match, Search_Locations)(New Match(DataTypeMatch.m_date, DateCompare, dpDate.SelectedDate, False), DateSelect))
            End If 'end set date and date comparison
            dgResults.ItemsSource = files
            locations.Clear()
            If Not IsNothing(LocSelect) Then locations.AddRange(LocSelect.SelectedFolders)
            ' exclude and the freshly built filters are passed along, so a later change to the
            ' controls does not affect a search already running.
            FS = New FlexSearch(locations, exclude, filters)

            ' Results go to safeUpdateGui, completion to done_callback and status text to
            ' progress_callback; each one hops to the UI thread before touching controls.
            FS.search(get_wcs, AddressOf Me.safeUpdateGui, AddressOf done_callback, AddressOf progress_callback)
        End If
    End Sub

    ''' <summary>
    ''' Maps the file-kind selection to wildcard patterns, with "*.*" for all files; if the
    ''' selection matches no case, the function returns Nothing.
    ''' </summary>
    Private Function get_wcs() As String()
        Select Case cmbFileKind.SelectedItem.GetHashCode
            Case cbiDocument.GetHashCode
                Return {"*.doc", "*.docx", "*.pdf", "*.odt", "*.wp", "*.rtf", "*.xls", "*.ppt",
                        "*.vsd", "*.vss", "*.vsx", "*.vtx"}
            Case cbiArchieves.GetHashCode
                Return {"*.a", "*.ar", "*.cpio", "*.shar", "*.LBR", "*.iso", "*.lbr", "*.mar", "*.tar",
                        "*.bz2", "*.gz", "*.lz", "*.lzma", "*.lzo", "*.rz", "*.sfark", "*.7zip", "*.izo",
                        "*.rar", "*.zip", "*.7z", "*.s7z", "*.ace", "*.afa", "*.alz", "*.arc",
                        "*.arj", "*.ba", "*.bh", "*.cab", "*.cfs", "*.cpt", "*.dar", "*.dd", "*.dgc",
                        "*.dmg"}
            Case cbiCode.GetHashCode
                Return {"*.ASM", "*.S", "*.BAS", "*.BB", "*.BMX", "*.C", "*.CLJ", "*.CLS", "*.COB",
                        "*.CBL", "*.CPP", "*.CC", "*.CXX", "*.C", "*.CS", "*.CSPROJ", "*.D", "*.DBA",
                        "*.DBPro", "*.E", "*.EFS", "*.EGT", "*.EL", "*.FOR", "*.FTN", "*.F", "*.F77",
                        "*.F90", "*.FRM", "*.FRX", "*.GED", "*.GM6", "*.GMD", "*.GMK", "*.GML", "*.GO",
                        "*.H", "*.HPP", "*.HXX", "*.HS", "*.INC", "*.JAVA", "*.L", "*.LISP", "*.M",
                        "*.M", "*.M", "*.M4", "*.ML", "*.N", "*.PAS", "*.PP", "*.P", "*.P", "*.PHP",
                        "*.PHP3", "*.PHP4", "*.PHP5", "*.PHPS", "*.Phtml", "*.PIV", "*.PL",
                        "*.PM", "*.PRG", "*.PY", "*.RB", "*.RESX", "*.RC", "*.RC2", "*.SCI", "*.SCE",
                        "*.SCM", "*.SKB", "*.SKC", "*.SKD", "*.SKF", "*.SKG", "*.SKI", "*.SKK", "*.SKM",
                        "*.SKO", "*.SKP", "*.SKQ", "*.SKS", "*.SKT", "*.SKZ", "*.SLN", "*.SPIN", "*.STK",
                        "*.VAP", "*.VB", "*.VBP", "*.VIP", "*.VBG", "*.VBPROJ", "*.VCPROJ", "*.VDPROJ",
                        "*.XPL", "*.XQ", "*.XSL", "*.Y"}
            Case cbiMusic.GetHashCode
                Return {"*.AIFF", "*.AU", "*.CDDA", "*.RAW", "*.WAV", "*.FLAC", "*.LA", "*.PAC",
                        "*.M4A", "*.APE", "*.RKA", "*.SHN", "*.TTA", "*.WV", "*.WMA", "*.AMR", "*.MP2",
                        "*.MP3", "*.Speex", "*.GSM", "*.WMA", "*.AAC", "*.m4a", "*.mp4", "*.m4p", "*.aac",
                        "*.MPC", "*.VQF", "*.RA", "*.RM", "*.OTS", "*.SWA", "*.VOX", "*.VOC", "*.DWD",
                        "*.SMP", "*.AUP", "*.BAND", "*.CUST", "*.MID", "*.MUS", "*.SIB", "*.LY",
                        "*.GYM", "*.VGM", "*.PSF", "*.NSF", "*.MOD", "*.PTB", "*.S3M", "*.XM", "*.IT",
                        "*.MT2", "*.MNG", "*.RMJ", "*.SPC", "*.NIFF", "*.TXM", "*.YM", "*.JAM", "*.ASF",
                        "*.MP1", "*.MSCZ", "*.MSCZ,", "*.ASX", "*.M3U", "*.PLS", "*.RAM", "*.XSPF", "*.ZPL"}
            Case cbiImages.GetHashCode
                Return {"*.ASE", "*.ART", "*.BMP", "*.BLP", "*.CIT", "*.CPT", "*.CUT",
                        "*.DDS", "*.DIB", "*.DjVu", "*.EGT", "*.Exif", "*.GIF", "*.GPL",
                        "*.ICNS", "*.ICO", "*.iff", "*.ilbm", "*.lbm", "*.JNG",
                        "*.JPEG", "*.JFIF", "*.jpg", "*.jpeg)", "*.JP2", "*.JPS", "*.LBM",
                        "*.MAX", "*.MIFF", "*.MNG", "*.MSP", "*.NITF", "*.PBM", "*.PC1",
                        "*.PC2", "*.PC3", "*.PCF", "*.PCX", "*.PDN", "*.PGM", "*.PI1",
                        "*.PI2", "*.PI3", "*.PICT", "*.PCT", "*.PNG", "*.PNM", "*.PNS",
                        "*.PPM", "*.PSB", "*.PSD", "*.PDD", "*.PSP", "*.PX",
                        "*.PXR", "*.QFX", "*.RAW", "*.RLE", "*.SCT", "*.SGI",
                        "*.RGB", "*.INT", "*.BW", "*.tga", "*.targa", "*.icb", "*.vda", "*.vst",
                        "*.pix", "*.tif", "*.tiff", "*.XBM", "*.XCF", "*.XPM"}
            Case cbiAscii.GetHashCode
                Return {"*.txt", "*.rtf"}
            Case cbiAll.GetHashCode
                Return {"*.*"}
            Case cbiExe.GetHashCode
                Return {"*.exe", "*.bat"}
        End Select
    End Function
    Public Sub safeUpdateGui(ByVal lst As List(Of String)) 'this proxy will marshal the call to the UI thread
        ' The list is passed as the single element of the argument array, so updInvoke receives it
        ' as its lst parameter.
        Dispatcher.BeginInvoke(New DelegateUpdateGui(AddressOf updInvoke), {lst})
        'Will pass the caller (proxy's) parameters to the callee function
    End Sub
    Public Sub updInvoke(ByVal lst As List(Of String)) 'this method will run INSIDE the UI thread
        For Each s In lst
            ' Each path becomes a FileInformation added to the bound collection, so the grid shows
            ' results as batches arrive.
            files.Add(New FileInformation(s))
        Next
    End Sub
    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        ' The dialog is created once and reused, so its folder choices persist between opens until
        ' cmdReset sets it to Nothing.
        If IsNothing(LocSelect) Then LocSelect = New LocationSelect
        LocSelect.Owner = Me
        LocSelect.ShowDialog()
    End Sub
    ''' <summary>
    ''' Only the direct visual children of grdSearchOptions are switched, not controls nested deeper
    ''' inside them.
    ''' </summary>
    Private Sub changeGRPState(ByVal enabled As Boolean)
        ' Loop through all the children of the Grid.
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(Me.grdSearchOptions) - 1
            Dim child As Visual = VisualTreeHelper.GetChild(Me.grdSearchOptions, i)
            CType(child, Control).IsEnabled = enabled
        Next
    End Sub
    Public Delegate Sub delegateDoneCB()
    Private Sub done_callback()
        ' Posting doneInvoke to the Dispatcher lets FlexSearch signal completion from any thread.
        Me.Dispatcher.BeginInvoke(New delegateDoneCB(AddressOf doneInvoke))
    End Sub
    ''' <summary>
    ''' Restoring the "Start Search" caption is what makes the next click start a new search instead
    ''' of taking the stop branch.
    ''' </summary>
    Private Sub doneInvoke()
        cmdStartSearch.Content = "Start Search"
        lblProgress.Content = "done"
        changeGRPState(True)
    End Sub
    Public Delegate Sub delegatePGC(ByVal message As String)
    Private Sub progress_callback(message As String)
        ' As with results, the message is wrapped in an argument array so progressInvoke gets it
        ' as its parameter.
        Me.Dispatcher.BeginInvoke(New delegatePGC(AddressOf progressInvoke), {message})
    End Sub
    Private Sub progressInvoke(message As String)
        lblProgress.Content = message
    End Sub
    Private Sub HandleCTMenu(sender As Object, e As System.Windows.Controls.ContextMenuEventArgs) Handles dgResults.ContextMenuOpening
        Dim f As Object
        ' DataContext of the clicked element is the row's FileInformation when the click lands on
        ' a result row.
        f = CType(e.OriginalSource, FrameworkElement).DataContext
        If TypeOf f Is FileInformation AndAlso Not IsNothing(dgResults.SelectedItem) Then
            dgResults.ContextMenu = dgResults.Resources("DefaultContextMenu")
        Else
            ' Marking the event handled suppresses the menu when the click is on empty grid area
            ' or nothing is selected.
            e.Handled = True
        End If
    End Sub
    Private Sub done_cb()
        ' For the listed states the licence window is queued first; the version label is then
        ' queued by handleUpdate regardless of state.
        If {LicenseState.None, LicenseState.TrialRunning, LicenseState.TrialExpired _
            , LicenseState.HASH_CHECHK_FAILED}.Contains(License.LicState) Then
            safeShowLicWin()
        End If
        Me.Dispatcher.BeginInvoke(New ShowLicwInDel(AddressOf handleUpdate))
    End Sub
    Private Sub safeShowLicWin()
        Me.Dispatcher.BeginInvoke(New ShowLicwInDel(AddressOf showLicWin))
    End Sub
    Private Sub showLicWin()
        ' The lock is held for as long as the modal dialog stays open, because ShowDialog returns
        ' only when the window closes.
        SyncLock (License.SYNC_LOCK)
            licwin = New LicenceWindow
            licwin.setLic(License)
            licwin.Owner = Me
            licwin.ShowDialog()

        End SyncLock
    End Sub
    Private Sub handleUpdate()
        ' With no update address the label shows plain version text; otherwise the text sits
        ' inside a hyperlink.
        If License.UPDATE_URI.Length = 0 Then
            lblVersion.Inlines.Clear()
            lblVersion.Text = "Version: " + License.Version
        Else
            Dim updateLink As Hyperlink = New Hyperlink
            ' The relative "update" URI is what handle_link_out looks for to send the click to
            ' License.UPDATE_URI.
            updateLink.NavigateUri = New Uri("update", UriKind.Relative)
            updateLink.AddHandler(Hyperlink.RequestNavigateEvent, New RoutedEventHandler(AddressOf handle_link_out))
            lblVersion.Inlines.Clear()
            lblVersion.Inlines.Add(updateLink)
            updateLink.Inlines.Add("Version: " + License.Version + " [Click To Update]")
        End If
    End Sub
    Private Sub MainWindow_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
        ' The running search is asked to stop before End terminates the whole process.
        If Not IsNothing(FS) Then FS.done = True
        End
    End Sub
    Private Sub HandleContext(sender As Object, e As RoutedEventArgs)
        ' The action is chosen from the clicked menu item's header text, matched
        ' case-insensitively.
        Dim where As String = DirectCast(sender, MenuItem).Header.ToString.ToLower
        Dim len As Integer = dgResults.SelectedItems.Count
        If where.Contains("open file") Then
            For Each fi As FileInformation In dgResults.SelectedItems
                Process.Start(fi.path)
            Next
        ElseIf where.Contains("directory") Then
            For Each fi As FileInformation In dgResults.SelectedItems
                Process.Start(System.IO.Path.GetDirectoryName(fi.path))
            Next
        ElseIf where.Contains("delete") Then
            ' Deleted items are collected first and removed from files afterwards, because
            ' removing them while enumerating SelectedItems would change the collection being
            ' looped over.
            Dim deleted As List(Of FileInformation) = New List(Of FileInformation)
            For Each item As FileInformation In dgResults.SelectedItems
                Try
                    FileIO.FileSystem.DeleteFile(item.path)
                    deleted.Add(item)
                Catch ex As Exception
                End Try
            Next
            For Each fo As FileInformation In deleted
                files.Remove(fo)
            Next
            MsgBox(deleted.Count & " From " & len & " files were deleted succesfully")
        End If
    End Sub
    Private Sub numeric_preview(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        Dim regex As Regex = New Regex("[^0-9]+")
        ' Any typed text with a non-digit character is rejected, e.g. "a", "-" or ".", so only
        ' digits reach the box this handler is attached to.
        e.Handled = regex.IsMatch(e.Text)
    End Sub
    Public Sub handle_link_out(ByVal sender As Object, ByVal e As RequestNavigateEventArgs)
        If e.Uri.ToString.ToLower.Contains("update") AndAlso License.UPDATE_URI.Length > 0 Then
            Process.Start(License.UPDATE_URI)
        Else
            ' Any other link is passed through UrlOut.handle_link_out and the result is opened.
            Process.Start(UrlOut.handle_link_out(e.Uri.ToString).ToString)
        End If
    End Sub
    Private Sub txtFilenameKW_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtFilenameKW.GotFocus
        ' The Static flag is kept per window instance, so the box is blanked only on its first
        ' focus.
        Static cleared As Boolean
        If Not cleared Then
            Me.txtFilenameKW.Text = ""
        End If
        cleared = True
    End Sub

    Private Sub txtFilenameKW_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtFilenameKW.TextChanged
        ' Typing while focused ticks the checkbox; any empty text unticks it, including the
        ' blanking on first focus and the reset.
        If txtFilenameKW.IsFocused And txtFilenameKW.Text.Length > 0 Then
            Me.chkFileName.IsChecked = True
        ElseIf txtFilenameKW.Text.Length = 0 Then
            Me.chkFileName.IsChecked = False
        End If
    End Sub
    Private Sub txtContentKW_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtContentKW.GotFocus
        ' Same first-focus blanking as the filename box, with its own Static flag.
        Static cleared As Boolean
        If Not cleared Then
            Me.txtContentKW.Text = ""
        End If
        cleared = True
    End Sub

    Private Sub txtContentKW_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtContentKW.TextChanged
        ' Mirrors the filename box: focused typing ticks chkContent, and empty text unticks it.
        If txtContentKW.IsFocused And txtContentKW.Text.Length > 0 Then
            Me.chkContent.IsChecked = True
        ElseIf txtContentKW.Text.Length = 0 Then
            Me.chkContent.IsChecked = False
        End If
    End Sub
    Private Sub dgResults_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles dgResults.SelectionChanged

    End Sub

    Private Sub DataGridRow_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        Dim depObj As DependencyObject = CType(e.OriginalSource, DependencyObject)
        ' Walks up the visual tree from the clicked element to its DataGridRow; the loop ends with
        ' Nothing when the click was not inside a row.
        While (TypeOf depObj Is DataGridRow) = False AndAlso (depObj IsNot Nothing)
            depObj = VisualTreeHelper.GetParent(depObj)
        End While
        If depObj IsNot Nothing Then
            Dim row As DataGridRow = CType(depObj, DataGridRow)
            ' Only rows bound to a FileInformation open a file, so header or placeholder rows do
            ' nothing.
            If TypeOf row.DataContext Is FileInformation Then
                Dim fi As FileInformation = CType(row.DataContext, FileInformation)
                Process.Start(fi.path)
            End If

        End If


    End Sub

    Private Sub Hyperlink_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs)

    End Sub

    Private Sub cmdReset_Click(sender As Object, e As RoutedEventArgs) Handles cmdReset.Click
        txtContentKW.Text = ""
        ' The integer 0 is converted to the string "0", which the size check treats as no size
        ' filter.
        txtSize.Text = 0
        txtFilenameKW.Text = ""
        chkContent.IsChecked = False
        chkFileName.IsChecked = False
        cmbDate.SelectedIndex = 0
        cmbDateCompare.SelectedIndex = 0
        cmbFileKind.SelectedIndex = 0
        ' Index 2 selects the unit scaled by 1000^2 in the size filter.
        cmbSizeUnit.SelectedIndex = 2
        cmbFileSize.SelectedIndex = 0
        cmbDateCompare.SelectedIndex = 0
        dpDate.SelectedDate = Nothing
        locations.Clear()
        ' Dropping the dialog means the next folder selection starts from a new LocationSelect,
        ' matching the cleared locations list.
        LocSelect = Nothing
    End Sub
End Class
