Imports System.IO
Imports System.IO.Packaging
Imports System.Threading
Imports Xunit

Public Class SearchTests
    Implements IDisposable

    ''' <summary>
    ''' Only a path. The folder comes into being when MakeFile or MakeDocx first writes under it,
    ''' which is why Dispose checks that it exists.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    ''' <summary>
    ''' Makes any missing folders on the way and returns the full path, so tests can compare it with
    ''' what the search reports.
    ''' </summary>
    Private Function MakeFile(name As String, Optional content As String = "") As String
        Dim full As String = Path.Combine(root, name)
        Directory.CreateDirectory(Path.GetDirectoryName(full))
        File.WriteAllText(full, content)
        Return full
    End Function

    ''' <summary>
    ''' Writes a package holding one part, /word/document.xml, whose single w:t element carries the
    ''' given text. That gives the content search a docx body to read.
    ''' </summary>
    Private Sub MakeDocx(name As String, text As String)
        Using pkg As Package = Package.Open(Path.Combine(root, name), FileMode.Create)
            Dim part As PackagePart = pkg.CreatePart(New Uri("/word/document.xml", UriKind.Relative), "application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml")
            Using writer As New StreamWriter(part.GetStream())
                writer.Write("<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body><w:p><w:r><w:t>" & text & "</w:t></w:r></w:p></w:body></w:document>")
            End Using
        End Using
    End Sub

    Private Shared Function Filter(match As Match, where As Search_Locations) As KeyValuePair(Of Match, Search_Locations)
        Return New KeyValuePair(Of Match, Search_Locations)(match, where)
    End Function

    ''' <summary>
    ''' Depth -1 searches the folder and all below it. Depth 0 searches only the folder's own files,
    ''' as APartlyTickedFolder_SearchesOnlyItsOwnFiles relies on.
    ''' </summary>
    Private Shared Function Location(folder As String, depth As Integer) As KeyValuePair(Of String, Integer)
        Return New KeyValuePair(Of String, Integer)(folder, depth)
    End Function

    ' Builds the search as MainWindow.cmdStartSearch_Click does and collects what the result
    ' callback hands on until the done callback runs. stopAtStart presses Stop Search as the
    ' first folder is entered. Without the result callback, the results are read from
    ' FlexSearch.files once the search is done.
    Private Function Search(locations As KeyValuePair(Of String, Integer)(), filters As KeyValuePair(Of Match, Search_Locations)(), Optional stopAtStart As Boolean = False, Optional withResultCallback As Boolean = True) As List(Of String)
        Dim found As New List(Of String)
        Dim finished As New ManualResetEvent(False)
        Dim fs As New FlexSearch(New List(Of KeyValuePair(Of String, Integer))(locations), New List(Of String), New List(Of KeyValuePair(Of Match, Search_Locations))(filters))
        Dim progress As Action(Of String) = Nothing
        ' Stop Search is pressed by setting fs.done from the first progress message. Without
        ' stopAtStart no progress callback is passed at all.
        If stopAtStart Then progress = Sub(message) fs.done = True
        Dim results As Action(Of List(Of String)) = Nothing
        If withResultCallback Then results = Sub(lst) found.AddRange(lst)
        fs.search({"*.*"}, results, Sub() finished.Set(), progress)
        ' Twenty seconds without the done callback fails the test instead of leaving it hanging.
        Assert.True(finished.WaitOne(20000))
        If Not withResultCallback Then found.AddRange(fs.files)
        ' Sorting makes the check independent of the order in which folders are walked. The
        ' expected arrays are written in that sorted order.
        found.Sort()
        Return found
    End Function

    <Fact>
    Public Sub FileNameWords_FindTheMatchingFilesOnly()
        Dim top = MakeFile("a_report.txt")
        Dim deep = MakeFile(Path.Combine("sub", "b_Report.doc"))
        Dim other = MakeFile(Path.Combine("sub", "other.txt"))
        ' A folder where no file has the word, and "txt" twice in one name.
        Dim listed = MakeFile(Path.Combine("notes", "txt_list.txt"))
        Dim words = Filter(New Match(DataTypeMatch.m_string, MatchT.Contains, "report", False), Search_Locations.Title)
        Assert.Equal({top, deep}, Search({Location(root, -1)}, {words}))
        ' The same two files must come out whether they are handed on through the result callback
        ' or read from fs.files afterwards.
        Assert.Equal({top, deep}, Search({Location(root, -1)}, {words}, withResultCallback:=False))
        ' Ending in "txt" keeps the three .txt files and drops b_Report.doc. txt_list.txt must
        ' appear once even though its name holds "txt" twice.
        Assert.Equal({top, listed, other}, Search({Location(root, -1)}, {Filter(New Match(DataTypeMatch.m_string, MatchT.ends_with, "txt", False), Search_Locations.Title)}))
    End Sub

    <Fact>
    Public Sub AFolderReachedTwice_GivesEachMatchOnce()
        Dim deep = MakeFile(Path.Combine("docs", "x.txt"))
        ' docs is reached three times: twice as its own location and once through root's full
        ' depth. x.txt must still come back once.
        Dim found = Search({Location(Path.Combine(root, "docs"), -1), Location(Path.Combine(root, "docs"), -1), Location(root, -1)}, {})
        Assert.Equal({deep}, found)
    End Sub

    <Fact>
    Public Sub ContentWords_AreFoundInPlainFilesAndDocx()
        Dim plain = MakeFile("plain.txt", "a Needle in here")
        MakeFile("plain_not.txt", "nothing")
        MakeDocx("word.docx", "the needle is here")
        MakeDocx("word_not.docx", "nothing")
        ' "needle" finds "Needle" in plain.txt, so with the last argument False case is not
        ' compared. The docx match comes from the text inside word/document.xml.
        Dim found = Search({Location(root, -1)}, {Filter(New Match(DataTypeMatch.m_string, MatchT.Contains, "needle", False), Search_Locations.Content)})
        Assert.Equal({plain, Path.Combine(root, "word.docx")}, found)
    End Sub

    <Fact>
    Public Sub Size_LargerSmallerAndEqualTo_UseTheUnitAsAPowerOf1000()
        Dim small = MakeFile("small.bin", New String("x"c, 1500))
        Dim big = MakeFile("big.bin", New String("x"c, 2500))
        ' 2 KB, the unit's index being 1, as MainWindow computes it.
        Dim bytes As Double = Long.Parse("2") * Math.Pow(1000, 1)
        ' With 2000 bytes as the bound, the 2500-byte file is Higher and the 1500-byte file is
        ' Lower. EqualTo is then checked against the exact byte count, 1500.
        Assert.Equal({big}, Search({Location(root, -1)}, {Filter(New Match(DataTypeMatch.m_double, MatchT.Higher, bytes, False), Search_Locations.Filesize)}))
        Assert.Equal({small}, Search({Location(root, -1)}, {Filter(New Match(DataTypeMatch.m_double, MatchT.Lower, bytes, False), Search_Locations.Filesize)}))
        Assert.Equal({small}, Search({Location(root, -1)}, {Filter(New Match(DataTypeMatch.m_double, MatchT.EqualTo, 1500.0, False), Search_Locations.Filesize)}))
    End Sub

    <Fact>
    Public Sub DateModified_AfterAndBefore()
        Dim old = MakeFile("old.txt")
        File.SetLastWriteTime(old, New Date(2000, 1, 1))
        Dim recent = MakeFile("recent.txt")
        Dim pivot As Date? = New Date(2010, 1, 1)
        ' The pivot of 2010 lies between old.txt, dated 2000, and recent.txt, written just now, so
        ' each comparison keeps exactly one file.
        Assert.Equal({recent}, Search({Location(root, -1)}, {Filter(New Match(DataTypeMatch.m_date, MatchT.Higher, pivot, False), Search_Locations.DateModified)}))
        Assert.Equal({old}, Search({Location(root, -1)}, {Filter(New Match(DataTypeMatch.m_date, MatchT.Lower, pivot, False), Search_Locations.DateModified)}))
    End Sub

    <Fact>
    Public Sub AllFilters_MustPass()
        Dim bigReport = MakeFile("report_big.txt", New String("x"c, 2000))
        MakeFile("report_small.txt", "x")
        MakeFile("other_big.txt", New String("x"c, 2000))
        ' report_big.txt passes both filters. report_small.txt fails the size bound of 1000 bytes
        ' and other_big.txt fails the title word, so one failing filter is enough to drop a file.
        Dim found = Search({Location(root, -1)}, {
            Filter(New Match(DataTypeMatch.m_double, MatchT.Higher, 1000.0, False), Search_Locations.Filesize),
            Filter(New Match(DataTypeMatch.m_string, MatchT.Contains, "report", False), Search_Locations.Title)})
        Assert.Equal({bigReport}, found)
    End Sub

    <Fact>
    Public Sub APartlyTickedFolder_SearchesOnlyItsOwnFiles()
        Dim own = MakeFile("own.txt")
        MakeFile(Path.Combine("sub", "deeper.txt"))
        ' sub\deeper.txt lies one level down and is skipped at depth 0.
        Assert.Equal({own}, Search({Location(root, 0)}, {}))
    End Sub

    <Fact>
    Public Sub StopSearch_EndsTheSearchWithTheDoneCallback()
        MakeFile(Path.Combine("sub1", "a.txt"))
        MakeFile(Path.Combine("sub2", "b.txt"))
        ' Files exist in both subfolders, yet nothing comes back. The done callback must still run
        ' after the stop, or the wait in Search fails.
        Assert.Empty(Search({Location(root, -1)}, {}, stopAtStart:=True))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(root) Then Directory.Delete(root, True)
    End Sub
End Class
