' Searches folder trees on a background thread for files whose names fit the given wildcards and
' that pass every filter. search stores the callbacks and starts asyncSearch, which sorts the
' filters, walks each location to its depth through dirIterate, and then calls the done callback.
' dirIterate filters each folder's files through removeNonMatching, which reports matches to the
' callback per folder and adds them to the shared files list under a lock. StopAsyncSearch only
' sets done, which each folder checks on entry, and folders_done keeps a folder from being
' searched twice across locations.
Imports System
Imports System.Collections.Generic

Public Class FlexSearch
    Public filters As List(Of KeyValuePair(Of Match, Search_Locations))
    Dim Locations As List(Of KeyValuePair(Of String, Integer))
    Dim exclude As List(Of String)
    Dim thr As System.Threading.Thread
    Public files As List(Of String)
    Dim cb As Action(Of List(Of String))
    Dim done_callback As Action

    Dim synclock_progress As Object
    Public wildcards() As String
    Dim progress As KeyValuePair(Of Integer, Integer)
    Dim progress_cb As Action(Of String)
    Public done As Boolean

    ''' <summary>
    ''' Every folder entered is added here and checked by forbidden; it is never cleared, so one
    ''' instance enters each folder at most once across all search calls.
    ''' </summary>
    Private folders_done As List(Of String)

    Public Sub New(Locations As List(Of KeyValuePair(Of String, Integer)), exclude As List(Of String), filters As List(Of KeyValuePair(Of Match, Search_Locations)))
        Me.Locations = Locations
        Me.exclude = exclude
        Me.filters = filters
        folders_done = New List(Of String)
    End Sub

    Sub StopAsyncSearch()
        done = True
    End Sub

    ''' <summary>
    ''' cb, when supplied, is invoked whenever a folder has matches.
    ''' </summary>
    Sub search(wildcards As String(), Optional ByRef cb As Action(Of List(Of String)) = Nothing, Optional ByRef done_callback As Action = Nothing, Optional ByRef progress_cb As Action(Of String) = Nothing)
        Me.wildcards = wildcards
        Me.cb = cb
        Me.progress_cb = progress_cb
        Me.done_callback = done_callback
        thr = New System.Threading.Thread(AddressOf Me.asyncSearch)
        thr.Start()
    End Sub

    Private Sub asyncSearch()


        ' Filters run in ascending Search_Locations order, so Content filters are evaluated last.
        filters.Sort(New KVPSort)

        files = New List(Of String)

        Dim i As Integer = 0
        While Locations.Count > i
            If Not forbidden(Locations(i).Key) Then
                dirIterate(Locations(i).Key, Locations(i).Value)
            End If
            i += 1
        End While

        signal_end()

    End Sub


    ''' <summary>
    ''' rec is the number of subfolder levels still to descend: 0 reads only this folder, 1 adds its
    ''' direct subfolders, and a negative value never reaches 0, so the whole tree is walked.
    ''' Subfolders are searched before this folder's own files are filtered.
    ''' </summary>
    Public Function dirIterate(dir As String, rec As Integer)
        Dim files As New List(Of String)
        Dim folders As New List(Of String)
        folders_done.Add(dir)

        ' A folder entered after a stop returns at once, and asyncSearch signals the end once.
        If done Then
            Exit Function
        End If

        If Not IsNothing(progress_cb) Then
            progress_cb.Invoke("Searching in " + dir)
        End If


        ' Folders that can't be listed are left with empty lists and add nothing.
        Try
            folders.AddRange(FileIO.FileSystem.GetDirectories(dir))
            files.AddRange(FileIO.FileSystem.GetFiles(dir, FileIO.SearchOption.SearchTopLevelOnly, wildcards))
        Catch ex As Exception
        End Try

        If rec = 0 Or folders.Count = 0 Then


            'check files for match
            SyncLock Me.files
                removeNonMatching(files)
                Me.files.AddRange(files)
            End SyncLock
        Else
            

            For Each subfolder In folders
                If Not forbidden(subfolder) Then
                    dirIterate(subfolder, rec - 1)
                End If
            Next

            'check files for match
            SyncLock Me.files
                removeNonMatching(files)
                Me.files.AddRange(files)
            End SyncLock
        End If
    End Function

    Private Function forbidden(folder As String) As Boolean
        If folders_done.Contains(folder) Then Return True
        For Each f In exclude
            ' Exclusion is a case-insensitive substring test on the whole path, so an entry "temp"
            ' also skips "C:\Templates" and every folder under any path containing it.
            If folder.ToLower.Contains(f.ToLower) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' All filters must match. The loop stops at the first failure, and a filter that throws, such
    ''' as one reading an unreadable file, counts as a failure.
    ''' </summary>
    Private Function filterCheck(file As String) As Boolean
        Dim filtermatch As Boolean = True
        Dim ix As Integer = 0
        While filtermatch And ix < filters.Count

                Try
                Select Case filters(ix).Value
                    Case Search_Locations.Content
                        If FileIO.FileSystem.GetFileInfo(file).Extension.ToLower.Contains("docx") Then
                            Dim item = DOCX.ReturnTextFromDocX(file)
                            filtermatch = filters(ix).Key.IsMatch(item)
                        Else
                            ' Non-docx files are matched against their full bytes decoded as
                            ' ASCII, so the whole file is read into memory.
                            filtermatch = filters(ix).Key.IsMatch(New System.Text.ASCIIEncoding().GetString(FileIO.FileSystem.ReadAllBytes(file)))
                        End If
                    Case Search_Locations.DateCreated
                        filtermatch = filters(ix).Key.IsMatch(FileIO.FileSystem.GetFileInfo(file).CreationTime)
                    Case Search_Locations.DateModified
                        filtermatch = filters(ix).Key.IsMatch(FileIO.FileSystem.GetFileInfo(file).LastWriteTime)
                    Case Search_Locations.LastAccessTime
                        filtermatch = filters(ix).Key.IsMatch(FileIO.FileSystem.GetFileInfo(file).LastAccessTime)
                    Case Search_Locations.Filesize
                        filtermatch = filters(ix).Key.IsMatch(FileLen(file))
                    Case Search_Locations.Title
                        filtermatch = filters(ix).Key.IsMatch(FileIO.FileSystem.GetName(file))
                End Select
            Catch ex As Exception
                filtermatch = False
            End Try

            ix += 1
        End While


        Return filtermatch
    End Function

    ''' <summary>
    ''' Matches are reported to cb before the caller's list is replaced in place with them. cb
    ''' therefore sees each folder's matches once, and only when there is at least one.
    ''' </summary>
    Sub removeNonMatching(ByRef file_list As List(Of String))
        Dim new_list As New List(Of String)
        For Each path In file_list
            If filterCheck(path) Then
                new_list.Add(path)
            End If
        Next

        If new_list.Count > 0 AndAlso Not IsNothing(cb) Then
            cb.Invoke(new_list)
        End If
        file_list.Clear()
        file_list.AddRange(new_list)

    End Sub

    Private Sub signal_end()
        If Not IsNothing(done_callback) Then
            done_callback.Invoke()
        End If
        
    End Sub

End Class
