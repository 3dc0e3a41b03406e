Imports System.Linq
Imports System.Net
Imports System.Reflection
Imports HPPSPCleaner.modInit15

' Calls the module as the program's forms do. MsgBox shows a real modal box under Mono, so a
' test that reaches one runs its call through ShownMessage, which closes the box and gives its text.
Public Class ModInit15Tests
    Implements IDisposable

    ''' <summary>
    ''' Runs the module's public routines the way the program's forms do, each test checking one
    ''' result against this machine, a temporary file or a control built in the test. xUnit makes a
    ''' new instance for every test, so each test gets its own empty folder under the temp path,
    ''' named with a fresh GUID, which Dispose deletes with everything in it. NewFile writes input
    ''' files into that folder. ShownMessage wraps any call that ends in MsgBox and returns the
    ''' box's text instead of leaving the test blocked.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "HPPSPCleaner.Tests." & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Returns the full path so a test can hand it straight to the routine under test.
    ''' </summary>
    Private Function NewFile(ByVal Name As String, ByVal Text As String) As String
        Dim file As String = Path.Combine(Folder, Name)
        IO.File.WriteAllText(file, Text)
        Return file
    End Function

    ''' <summary>
    ''' MsgBox blocks until its box closes, so a WinForms timer, whose ticks still run inside the
    ''' box's modal loop, finds the box every 100 ms, reads its text and closes it. The result stays
    ''' Nothing when no box was shown.
    ''' </summary>
    Private Shared Function ShownMessage(ByVal Action As Action) As String
        Dim shown As String = Nothing
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                        ' Only the message box is closed; any other open form,
                                        ' such as one a test shows, is left alone.
                                        If box.GetType().Name <> "MessageBoxForm" Then Continue For
                                        ' The text is read by reflection from a non-public
                                        ' instance field of the box form.
                                        shown = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                        box.Close()
                                    Next
                                End Sub
        closer.Start()
        Action()
        closer.Dispose()
        Return shown
    End Function

    <Fact>
    Public Sub LoadAppSetsNameVersionAndTitles()
        LoadApp()
        Assert.Equal("HP Proliant Support Pack Cleaner", strAppName)
        Assert.Equal("1.5 Build 2010.11.08", strAppVersion)
        Assert.Equal(strAppName & " v1.5 Build 2010.11.08", strAppNameMsg)
        Assert.Equal(strAppNameMsg & " - Jane Example", strAppFull)
    End Sub

    <Fact>
    Public Sub ComputerNameIsThisMachine()
        Assert.Equal(Dns.GetHostName(), ComputerName())
    End Sub

    <Fact>
    Public Sub MsgErrorShowsNumberDescriptionAndSource()
        ' Err is set by hand so MsgError has a known number, description and source to show; it is
        ' cleared afterwards so later tests start with no error.
        Err.Number = 53
        Err.Description = "File not found"
        Err.Source = "Probe"
        ' The three lines are joined with vbCr alone, not vbCrLf.
        Assert.Equal("Error Number: 53" & vbCr & "Error Description: File not found" & vbCr & "Error Source: Probe", ShownMessage(AddressOf MsgError))
        Err.Clear()
    End Sub

    <Fact>
    Public Sub SaveLogAppendsTimeStampedLinesBesideTheProgram()
        LoadApp()
        ' The value passed in is not used: SaveLog sets logFile to the log it wrote to.
        Dim logFile As String = "ignored"
        ' The log is deleted first because SaveLog appends, so the two writes give exactly two
        ' lines.
        IO.File.Delete(AppPath(strAppName & "-" & ComputerName() & ".log"))
        SaveLog(logFile, "first")
        SaveLog(logFile, "second")
        Assert.Equal(AppPath(strAppName & "-" & ComputerName() & ".log"), logFile)
        Dim lines As String() = IO.File.ReadAllLines(logFile)
        Assert.Equal(2, lines.Length)
        Assert.EndsWith(" - second", lines(1))
        ' Each line is a date and time, then " - ", then the text, so removing the " - first" tail
        ' must leave something IsDate accepts.
        Assert.True(IsDate(Left(lines(0), lines(0).Length - " - first".Length)))
    End Sub

    <Fact>
    Public Sub AppPathIsInTheProgramFolder()
        ' The separator is a backslash even where the platform uses forward slashes.
        Assert.Equal(Path.GetDirectoryName(GetType(modInit15).Assembly.Location) & "\a.txt", AppPath("a.txt"))
    End Sub

    <Fact>
    Public Sub MouseWaitAndMouseDefaultSetThePointer()
        MouseWait()
        Assert.Equal(Cursors.WaitCursor, Cursor.Current)
        MouseDefault()
        Assert.Equal(Cursors.Default, Cursor.Current)
    End Sub

    <Fact>
    Public Sub HandCursorAndDefaultCursorServeAShownForm()
        Using window As New Form()
            window.Show()
            Assert.Null(Record.Exception(Sub()
                                             HandCursor(window)
                                             DefaultCursor(window)
                                         End Sub))
        End Using
    End Sub

    <Fact>
    Public Sub DetectOSVersionReadsThisMachine()
        DetectOSVersion()
        Assert.Equal(Environment.OSVersion.Version.ToString(), OSVersion)
        Assert.NotEmpty(OSName)
        Assert.Equal(OSName & " " & OSServicePack & " Build " & OSBuildNumber, OSNameFull)
    End Sub

    <Fact>
    Public Sub MsgOSInfoStartsWithTheComputerName()
        Assert.StartsWith("Computer Name = " & Dns.GetHostName() & vbCr, MsgOSInfo())
    End Sub

    <Fact>
    Public Sub WindowsSKUMatchesTheCodeAsExactText()
        Assert.Equal("Undefined", WindowsSKU("0"))
        Assert.Equal("Ultimate Edition", WindowsSKU("1"))
        ' "01" and "1" name the same number but give different answers, so the code is matched as
        ' text and not as a number.
        Assert.Equal("N/A", WindowsSKU("01"))
        Assert.Equal("N/A", WindowsSKU("26"))
    End Sub

    <Fact>
    Public Sub FileExistsNeedsANonEmptyFile()
        Assert.True(FileExists(NewFile("full.txt", "x")))
        ' An empty file counts as missing.
        Assert.False(FileExists(NewFile("empty.txt", "")))
        Assert.False(FileExists(Path.Combine(Folder, "missing.txt")))
    End Sub

    <Fact>
    Public Sub List2FileSavesTheItemsAndSaysSo()
        LoadApp()
        Dim list As New ListBox()
        list.Items.AddRange(New Object() {"alpha", 42})
        Dim file As String = Path.Combine(Folder, "list.txt")
        ' Items are written with their displayed text, so the number 42 becomes the line "42".
        Assert.Equal("File " & file & " saved.", ShownMessage(Sub() List2File(list, file)))
        Assert.Equal(New String() {"alpha", "42"}, IO.File.ReadAllLines(file))
    End Sub

    <Fact>
    Public Sub ListFilesReportAMissingPathInsteadOfThrowing()
        Dim list As New ListBox()
        list.Items.Add("alpha")
        Dim missing As String = Path.Combine(Folder, "no", "list.txt")
        ' A missing folder is reported as error 76 in a message box, from all three routines,
        ' rather than thrown.
        Assert.StartsWith("Error Number: 76", ShownMessage(Sub() List2File(list, missing)))
        Assert.StartsWith("Error Number: 76", ShownMessage(Sub() File2List(list, missing)))
        Assert.StartsWith("Error Number: 76", ShownMessage(Sub() ServerFile2List(list, missing)))
        ' File2List and ServerFile2List add nothing when the file cannot be read, so only the one
        ' item added above is left.
        Assert.Equal(1, list.Items.Count)
    End Sub

    <Fact>
    Public Sub File2ListAppendsEveryLine()
        Dim list As New ListBox()
        list.Items.Add("kept")
        File2List(list, NewFile("lines.txt", "one" & vbCrLf & vbCrLf & "two" & vbCrLf))
        ' Blank lines are kept as empty items, and new items follow those already in the list.
        Assert.Equal(New String() {"kept", "one", "", "two"}, list.Items.Cast(Of String)().ToArray())
    End Sub

    <Fact>
    Public Sub ServerFile2ListSkipsBlankLines()
        Dim list As New ListBox()
        ServerFile2List(list, NewFile("servers.txt", " web1" & vbCrLf & "   " & vbCrLf & vbCrLf & "db2" & vbCrLf))
        ' Lines that are empty or hold only spaces are skipped; kept lines are not trimmed, so "
        ' web1" keeps its leading space.
        Assert.Equal(New String() {" web1", "db2"}, list.Items.Cast(Of String)().ToArray())
    End Sub

    <Fact>
    Public Sub InvertStringReverses()
        Assert.Equal("cba", InvertString("abc"))
    End Sub

    <Fact>
    Public Sub ExtractFileNameTakesWhatFollowsTheLastBackslash()
        ' The trailing space is dropped from the name that is returned.
        Assert.Equal("b.txt", ExtractFileName("C:\a\b.txt "))
        Assert.Equal("b.txt", ExtractFileName("b.txt"))
    End Sub

    <Fact>
    Public Sub PingMachineAnswersForThisMachineOnly()
        Assert.True(PingMachine("localhost"))
        Assert.False(PingMachine("no-such-host.invalid"))
    End Sub

    <Fact>
    Public Sub WaitLastsTheSecondsAsked()
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Wait(1)
        ' Only the lower bound matters; the wide upper bound allows for a slow machine.
        Assert.InRange(clock.ElapsedMilliseconds, 1000, 30000)
    End Sub

    <Fact>
    Public Sub TempDirectoryIsTheTempVariable()
        Dim before As String = Environment.GetEnvironmentVariable("TEMP")
        Environment.SetEnvironmentVariable("TEMP", Folder)
        Assert.Equal(Folder, TempDirectory())
        ' TEMP is put back so later tests see the machine's own temp folder.
        Environment.SetEnvironmentVariable("TEMP", before)
    End Sub

    <Fact>
    Public Sub FolderExistsTellsAFolderFromAMissingOne()
        Assert.True(FolderExists(Folder))
        Assert.False(FolderExists(Path.Combine(Folder, "missing")))
    End Sub

    <Fact>
    Public Sub CreateFolderMakesOneFolderAndIgnoresFailures()
        Dim made As String = Path.Combine(Folder, "made")
        CreateFolder(made)
        Assert.True(Directory.Exists(made))
        ' Calling again on an existing folder, or on a folder whose parent is missing, raises no
        ' exception, and the missing parent is not created.
        CreateFolder(made)
        CreateFolder(Path.Combine(Folder, "no", "parent"))
        Assert.False(Directory.Exists(Path.Combine(Folder, "no")))
    End Sub

    <Fact>
    Public Sub MoveLogEndSelectsTheLastLine()
        Dim log As New ListBox()
        log.Items.AddRange(New Object() {"a", "b", "c"})
        MoveLogEnd(log)
        Assert.Equal(2, log.SelectedIndex)
    End Sub

    <Fact>
    Public Sub ListViewToCSVWritesVisibleColumnsAndQuotesText()
        Dim view As New ListView()
        view.Columns.Add("First Name", 100)
        view.Columns.Add("Hidden", 0)
        view.Columns.Add("Age", 50)
        view.Items.Add(New ListViewItem(New String() {"Ann", "x", "42"}))
        Dim file As String = Path.Combine(Folder, "view.csv")
        Assert.Equal("File " & file & " Saved", ListViewToCSV(view, file))
        ' The column of width 0 is left out, spaces are removed from header names, and text is
        ' quoted while the number 42 is not.
        Assert.Equal("""FirstName"",""Age""" & vbCrLf & """Ann"",42" & vbCrLf, IO.File.ReadAllText(file))
        ' When the folder is missing, the result is a message returned rather than an exception,
        ' and only the folder's name is checked in it.
        Assert.Contains("no", ListViewToCSV(view, Path.Combine(Folder, "no", "view.csv")))
    End Sub

    <Fact>
    Public Sub File2ListViewSkipsTheHeaderAndKeepsCommasInTheLastField()
        Dim view As New ListView()
        For column As Integer = 1 To 5
            view.Columns.Add("C" & column)
        Next
        ' A data row with fewer fields than the view has columns throws, and the next line shows
        ' the pointer is set back to the default afterwards.
        Assert.ThrowsAny(Of Exception)(Sub() File2ListView(view, NewFile("short.csv", "h1,h2" & vbCrLf & "a,b" & vbCrLf)))
        Assert.Equal(Cursors.Default, Cursor.Current)
        File2ListView(view, NewFile("view.csv", "h1,h2,h3,h4,h5" & vbCrLf & "a, b ,c,d,e,f" & vbCrLf))
        Assert.Equal(1, view.Items.Count)
        ' The header line is skipped, fields are trimmed, and the fifth field takes the rest of
        ' the line, comma included.
        Assert.Equal(New String() {"a", "b", "c", "d", "e,f"}, view.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text).ToArray())
    End Sub

    <Fact>
    Public Sub TransformRepeatsTheKeyAndUndoesItself()
        Dim key As String = Chr(1) & Chr(2)
        ' The key's two characters are used in turn: 65 xor 1 gives 64 "@", 66 xor 2 gives 64 "@",
        ' and 67 xor 1 gives 66 "B", so applying Transform twice gives the input back.
        Assert.Equal("@@B", Transform("ABC", key))
        Assert.Equal("ABC", Transform(Transform("ABC", key), key))
    End Sub

    <Fact>
    Public Sub WindowCallsKeepTheExtendedStyle()
        Using window As New Form()
            Dim handle As Integer = window.Handle.ToInt32()
            SetWindowLong(handle, GWL_EXSTYLE, WS_EX_APPWINDOW)
            ' GetWindowLong reads back exactly the extended style that SetWindowLong set on the
            ' form's handle.
            Assert.Equal(WS_EX_APPWINDOW, GetWindowLong(handle, GWL_EXSTYLE))
        End Using
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Sleep(100)
        ' The lower bound sits slightly under 100 ms to allow for timer granularity.
        Assert.InRange(clock.ElapsedMilliseconds, 95, 30000)
    End Sub
End Class
