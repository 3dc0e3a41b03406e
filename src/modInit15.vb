' Keeps application and operating-system details in public module fields and provides helpers that
' the rest of the program calls. LoadApp fills the name and version strings that later serve as
' message titles and in the log-file name. DetectOSVersion fills the OS fields from WMI, and
' MsgOSInfo and WindowsSKU format them for display. The file helpers move text between files and
' list controls through the runtime's numbered file handles 100, 150 and 160, so two helpers
' sharing a number must not overlap. Other helpers wrap Win32 calls for cursors, the computer name
' and a wait that keeps processing messages, and Transform XORs text with a repeating key.
Option Explicit On
Imports Scripting
Imports System.IO

Public Module modInit15

    ''' <summary>
    ''' Filled by LoadApp. SaveLog builds its file name from strAppName and List2File uses it as the
    ''' message title, so LoadApp must run first. Until then strAppName is Nothing, the log name
    ''' starts with a hyphen and the title is empty.
    ''' </summary>
    Public strAppName As String
    Public strAppVersion As String
    Public strAppNameMsg As String
    Public strAppUser As String
    Public strAppCompany As String
    Public strAppLicense As String
    Public strAppFull As String
    Public strDeveloper As String
    Public strWebSite As String
    Public strLicenseVersionRequiered As String
    Public strAppBuild As String
    Public LoginSucceeded As String
    Public strUserName As String
    Public strPassWord As String
    Public strLicenseFileUser As String
    Public strLicenseFileCompany As String
    Public strLicenseFileType As String
    Public strLicenseFileData As String

    'Info OS
    Public OSName As String
    Public OSVersion As String
    Public OSBuildNumber As String
    Public OSBuildType As String
    Public OSServicePack As String
    Public OSArchitecture As String
    Public OSSerialNumber As String
    Public OSType As String
    Public OSRegisteredUser As String
    Public OSSKU As String
    Public OSNameFull As String

    ' Open/Save dialog requires a filter string previously formatted; for example
    ' "Application Files (*.exe)" & Chr$(0) & "*.exe" & Chr$(0) & vbNullString

    Public Sub LoadApp()
        Dim FullVersion1 As System.Diagnostics.FileVersionInfo
        FullVersion1 = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Windows.Forms.Application.ExecutablePath)

        strAppName = "HP Proliant Support Pack Cleaner"
        strAppBuild = "2010.11.08"
        strAppVersion = "1.5"
        strLicenseVersionRequiered = "10"
        ' The build is appended to the version number, so from here on strAppVersion holds the
        ' number, the word Build and the build string, and both strings below inherit that form.
        strAppVersion = strAppVersion & " Build " & strAppBuild
        strDeveloper = "Jane Example"
        strWebSite = "tools.example"

        strAppNameMsg = strAppName & " v" & strAppVersion
        strAppFull = strAppNameMsg & " - " & strDeveloper

    End Sub

    Private Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Int32) As Int32

    Public Function ComputerName() As String
        Dim iRetVal As Int32
        ' GetComputerName writes the name into this 512-character buffer and sets sSize to the
        ' name's length without the terminating null. Left therefore keeps only the name, and a
        ' zero return value means the call failed.
        Dim strComputer As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(512)
        Dim sSize As Int32 = Len(strComputer.Value)
        iRetVal = GetComputerName(strComputer.Value, sSize)
        If iRetVal Then
            ComputerName = Left(strComputer.Value, sSize)
        Else
            ' some error happened
            ComputerName = "N/A"
        End If
    End Function

    ''' <summary>
    ''' Reads the global Err object, so it only shows useful text when called from an error handler
    ''' after an error has been raised. It resets the cursor first so the dialog is not shown under
    ''' a wait cursor.
    ''' </summary>
    Public Sub MsgError()
        Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        MsgBox("Error Number: " & Err.Number & vbCr & "Error Description: " & Err.Description & vbCr & "Error Source: " & Err.Source, MsgBoxStyle.Critical + MsgBoxStyle.OKOnly, "Error")
    End Sub

    ''' <summary>
    ''' The value passed in as strFileLog is ignored and overwritten. The caller receives the log
    ''' path back through ByRef, and strLog is written after a timestamp and " - ".
    ''' </summary>
    Public Sub SaveLog(ByRef strFileLog As String, ByRef strLog As String)
        On Error GoTo Error_Handler
        ' For an application name "App" on a computer named "PC1", this asks AppPath for
        ' "App-PC1.log", which places the log beside the executable.
        strFileLog = AppPath(strAppName & "-" & ComputerName() & ".log")
        ' Append mode creates the file if it is missing and otherwise adds to its end, so the log
        ' grows across runs.
        FileOpen(100, strFileLog, OpenMode.Append)
        PrintLine(100, Microsoft.VisualBasic.Now() & " - " & strLog)
        FileClose(100)
        Exit Sub
Error_Handler:
        MsgError()
        ' After a write error the first close fails again on what was not written; the second
        ' frees the file number.
        On Error GoTo -1
        On Error Resume Next
        FileClose(100)
        FileClose(100)
    End Sub

    ''' <summary>
    ''' A directory path longer than three characters has no trailing backslash, so one is inserted.
    ''' A drive root such as C:\ already ends in one. For example, C:\Tools and a.log give
    ''' C:\Tools\a.log, while C:\ and a.log give C:\a.log.
    ''' </summary>
    Public Function AppPath(ByRef FileLog As String) As String
        If Len(My.Application.Info.DirectoryPath) > 3 Then
            AppPath = My.Application.Info.DirectoryPath & "\" & FileLog
        Else
            AppPath = My.Application.Info.DirectoryPath & FileLog
        End If
    End Function

    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    ''' <summary>
    ''' Together with SetWaitableTimer, CloseHandle and MsgWaitForMultipleObjects below, this
    ''' declaration serves Wait.
    ''' </summary>
    Private Declare Function CreateWaitableTimer Lib "kernel32" Alias "CreateWaitableTimerA" (ByVal lpSemaphoreAttributes As Integer, ByVal bManualReset As Integer, ByVal lpName As String) As Integer

    Private Declare Function OpenWaitableTimer Lib "kernel32" Alias "OpenWaitableTimerA" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal lpName As String) As Integer

    Private Declare Function SetWaitableTimer Lib "kernel32" (ByVal hTimer As Integer, ByRef lpDueTime As FILETIME, ByVal lPeriod As Integer, ByVal pfnCompletionRoutine As Integer, ByVal lpArgToCompletionRoutine As Integer, ByVal fResume As Integer) As Integer

    Private Declare Function CancelWaitableTimer Lib "kernel32" (ByVal hTimer As Integer) As Object

    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer

    Private Declare Function MsgWaitForMultipleObjects Lib "user32" (ByVal nCount As Integer, ByRef pHandles As Integer, ByVal fWaitAll As Integer, ByVal dwMilliseconds As Integer, ByVal dwWakeMask As Integer) As Integer

    Private Structure FILETIME
        Dim dwLowDateTime As Integer
        Dim dwHighDateTime As Integer
    End Structure

    Private Const QS_ALLEVENTS As Integer = &HBF

    Private Const WAIT_OBJECT_0 As Integer = 0

    Private Const WAIT_OBJECT_1 As Integer = 1

    ''' <summary>
    ''' Wait passes this value as the wake mask, so any kind of queued input or message wakes the
    ''' loop there.
    ''' </summary>
    Private Const QS_ALLINPUT As Integer = &HFF

    Private Const WAIT_TIMEOUT As Integer = &H102

    ''' <summary>
    ''' Passed as an Integer, -1 is the all-ones value, which MsgWaitForMultipleObjects treats as no
    ''' timeout.
    ''' </summary>
    Private Const INFINITE As Short = -1

    Private Const WAIT_ABANDONED As Integer = &H80

    Private Const WAIT_ABANDONED_0 As Integer = &H80

    Private Const WAIT_IO_COMPLETION As Integer = &HC0

    Private Const WAIT_FAILED As Integer = -1

    ''' <summary>
    ''' Wait compares Err.LastDllError with this code to tell whether CreateWaitableTimer opened an
    ''' existing timer of the same name.
    ''' </summary>
    Private Const ERROR_ALREADY_EXISTS As Short = 183

    Private Const QS_HOTKEY As Integer = &H80

    Private Const QS_KEY As Integer = &H1

    Private Const QS_MOUSEBUTTON As Integer = 4

    Private Const QS_MOUSEMOVE As Integer = 2

    Private Const QS_PAINT As Integer = &H20

    Private Const QS_POSTMESSAGE As Integer = 8

    Private Const QS_SENDMESSAGE As Integer = &H40

    Private Const QS_TIMER As Integer = &H10

    Private Const QS_MOUSE As Integer = (QS_MOUSEMOVE + QS_MOUSEBUTTON)

    Private Const QS_INPUT As Integer = (QS_MOUSE + QS_KEY)

    ''' <summary>
    ''' MouseWait and MouseDefault are used in pairs by the list and file helpers, and every error
    ''' path of those helpers also calls MouseDefault.
    ''' </summary>
    Public Sub MouseWait()
        Cursor.Current = Cursors.WaitCursor
    End Sub

    Public Sub MouseDefault()
        Cursor.Current = Cursors.Default
    End Sub
    Private Declare Function LoadCursor Lib "user32.dll" Alias "LoadCursorA" (ByVal hInstance As Integer, ByVal lpCursorName As Integer) As Integer

    Public Const GWL_EXSTYLE As Short = -20
    Public Const WS_EX_APPWINDOW As Integer = &H40000
    Private Const IDC_HAND As Integer = 32649

    Private Declare Function SetClassLong Lib "user32.dll" Alias "SetClassLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Public Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer
    Public Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer

    Const GCL_HCURSOR As Integer = -12
    Private Const IDC_ARROW As Short = 32512

    ''' <summary>
    ''' SetClassLong replaces the cursor stored in the window class of the form's handle, not just
    ''' this one form. The change therefore reaches every window of that class until DefaultCursor
    ''' stores the standard arrow again.
    ''' </summary>
    Public Sub HandCursor(ByRef strForm As Form)
        SetClassLong(strForm.Handle.ToInt32, GCL_HCURSOR, LoadCursor(0, IDC_HAND))
    End Sub
    Public Sub DefaultCursor(ByRef strForm As Form)
        SetClassLong(strForm.Handle.ToInt32, GCL_HCURSOR, LoadCursor(0, IDC_ARROW))
    End Sub

    Private Declare Function GetOpenFileName Lib "comdlg32.dll" Alias "GetOpenFileNameA" (ByRef pOpenfilename As OpenFilename) As Int32
    Private Declare Function GetSaveFileName Lib "comdlg32.dll" Alias "GetSaveFileNameA" (ByRef pOpenfilename As OpenFilename) As Int32


    Private Structure OpenFilename
        Dim lStructSize As Integer
        Dim hwndOwner As Integer
        Dim hInstance As Integer
        Dim lpstrFilter As String
        Dim lpstrCustomFilter As String
        Dim nMaxCustFilter As Integer
        Dim nFilterIndex As Integer
        Dim lpstrFile As String
        Dim nMaxFile As Integer
        Dim lpstrFileTitle As String
        Dim nMaxFileTitle As Integer
        Dim lpstrInitialDir As String
        Dim lpstrTitle As String
        Dim flags As Integer
        Dim nFileOffset As Short
        Dim nFileExtension As Short
        Dim lpstrDefExt As String
        Dim lCustData As Integer
        Dim lpfnHook As Integer
        Dim lpTemplateName As String
    End Structure

    Private Enum OFNFlagsEnum
        OFN_ALLOWMULTISELECT = 512
        OFN_CREATEPROMPT = 8192
        OFN_ENABLEHOOK = 32
        OFN_ENABLETEMPLATE = 64
        OFN_ENABLETEMPLATEHANDLE = 128
        OFN_EXPLORER = 524288
        OFN_EXTENSIONDIFFERENT = 1024
        OFN_FILEMUSTEXIST = 4096
        OFN_HIDEREADONLY = 4
        OFN_LONGNAMES = 2097152
        OFN_NOCHANGEDIR = 8
        OFN_NODEREFERENCELINKS = 1048576
        OFN_NOLONGNAMES = 262144
        OFN_NONETWORKBUTTON = 131072
        OFN_NOREADONLYRETURN = -32768
        OFN_NOTESTFILECREATE = 65536
        OFN_NOVALIDATE = 256
        OFN_OVERWRITEPROMPT = 2
        OFN_PATHMUSTEXIST = 2048
        OFN_READONLY = 1
        OFN_SHAREAWARE = 16384
        OFN_SHAREFALLTHROUGH = 2
        OFN_SHARENOWARN = 1
        OFN_SHAREWARN = 0
        OFN_SHOWHELP = 16
    End Enum

    Public Sub DetectOSVersion()
        On Error Resume Next
        ' The query is expected to return one operating-system instance. Under Resume Next, a
        ' property that fails to read is skipped and its field keeps its previous value.
        For Each objOperatingSystem As Object In GetObject("winmgmts:").ExecQuery("Select * from Win32_OperatingSystem")
            OSName = objOperatingSystem.Caption
            OSVersion = objOperatingSystem.Version
            OSBuildNumber = objOperatingSystem.BuildNumber
            OSBuildType = objOperatingSystem.BuildType
            OSServicePack = objOperatingSystem.CSDVersion
            OSType = objOperatingSystem.OSType
            OSRegisteredUser = objOperatingSystem.RegisteredUser
            OSSKU = objOperatingSystem.OperatingSystemSKU
            OSSerialNumber = objOperatingSystem.SerialNumber
            ' Val compares the leading number: "6.1.7601" and "10.0.19045" pass and "5.2.3790" does
            ' not. Older systems get "0" for SKU and architecture, which WindowsSKU shows as "Undefined".
            If Val(OSVersion) >= 6 Then
                OSSKU = objOperatingSystem.OperatingSystemSKU
                OSArchitecture = objOperatingSystem.OSArchitecture
            Else
                OSSKU = "0"
                OSArchitecture = "0"
            End If
            ' Joins the caption, the service pack and the build number with spaces. When there is
            ' no service pack, the result has two spaces before "Build".
            OSNameFull = OSName & " " & OSServicePack & " Build " & OSBuildNumber
        Next
    End Sub

    ''' <summary>
    ''' Declared without a return type, so the result is an Object holding a string. Lines are
    ''' separated by vbCr, and the computer name is looked up again on every call rather than
    ''' cached.
    ''' </summary>
    Public Function MsgOSInfo()
        MsgOSInfo = "Computer Name = " & ComputerName() & vbCr & _
        vbCr & "Caption = " & OSName & _
        vbCr & "Version = " & OSVersion & _
        vbCr & "Build = " & OSBuildNumber & " " & OSBuildType & _
        vbCr & "Service Pack = " & OSServicePack & _
        vbCr & "Registered User = " & OSRegisteredUser & _
        vbCr & "Serial Number = " & OSSerialNumber & vbCr
    End Function

    ''' <summary>
    ''' The comparison is on text, so only the exact strings "0" through "25" map to a name. Inputs
    ''' such as "01", " 1" or "26" fall through to "N/A".
    ''' </summary>
    Public Function WindowsSKU(ByRef Code As String) As String
        Select Case Code
            Case Is = "0"
                WindowsSKU = "Undefined"
            Case Is = "1"
                WindowsSKU = "Ultimate Edition"
            Case Is = "2"
                WindowsSKU = "Home Basic Edition"
            Case Is = "3"
                WindowsSKU = "Home Basic Premium Edition"
            Case Is = "4"
                WindowsSKU = "Enterprise Edition"
            Case Is = "5"
                WindowsSKU = "Home Basic N Edition"
            Case Is = "6"
                WindowsSKU = "Business Edition"
            Case Is = "7"
                WindowsSKU = "Standard Server Edition"
            Case Is = "8"
                WindowsSKU = "Datacenter Server Edition"
            Case Is = "9"
                WindowsSKU = "Small Business Server Edition"
            Case Is = "10"
                WindowsSKU = "Enterprise Server Edition"
            Case Is = "11"
                WindowsSKU = "Starter Edition"
            Case Is = "12"
                WindowsSKU = "Datacenter Server Core Edition"
            Case Is = "13"
                WindowsSKU = "Standard Server Core Edition"
            Case Is = "14"
                WindowsSKU = "Enterprise Server Core Edition"
            Case Is = "15"
                WindowsSKU = "Enterprise Server Edition for Itanium-Based Systems"
            Case Is = "16"
                WindowsSKU = "Business N Edition"
            Case Is = "17"
                WindowsSKU = "Web Server Edition"
            Case Is = "18"
                WindowsSKU = "Cluster Server Edition"
            Case Is = "19"
                WindowsSKU = "Home Server Edition"
            Case Is = "20"
                WindowsSKU = "Storage Express Server Edition"
            Case Is = "21"
                WindowsSKU = "Storage Standard Server Edition"
            Case Is = "22"
                WindowsSKU = "Storage Workgroup Server Edition"
            Case Is = "23"
                WindowsSKU = "Storage Enterprise Server Edition"
            Case Is = "24"
                WindowsSKU = "Server For Small Business Edition"
            Case Is = "25"
                WindowsSKU = "Small Business Server P'ium Edition"
            Case Else
                WindowsSKU = "N/A"
        End Select
    End Function

    ''' <summary>
    ''' For a missing file, FileLen raises an error and Resume Next skips the assignment, so intLen
    ''' stays -1 and the result is False. A zero-byte file also gives False, so only files that
    ''' exist and hold data return True.
    ''' </summary>
    Public Function FileExists(ByRef strFile As String) As Boolean
        On Error Resume Next
        Dim intLen As Integer = -1
        intLen = FileLen(strFile)
        If intLen = 0 Then Return (False)
        If intLen > 0 Then Return (True)
        Return (False)
    End Function

    ''' <summary>
    ''' Output mode truncates any existing file. With an empty list nothing is opened or written,
    ''' but the saved message is still shown.
    ''' </summary>
    Public Sub List2File(ByRef ListName As Windows.Forms.ListBox, ByRef strFileName As String)
        On Error GoTo Error_Handler
        Dim SaveString As String
        Dim index As Integer
        MouseWait()
        If ListName.Items.Count > 0 Then

            FileOpen(150, strFileName, OpenMode.Output)

            For index = 0 To (ListName.Items.Count - 1) Step 1
                ' Takes each item's display text through the compatibility helper, so the file
                ' holds one line per item in list order.
                SaveString = Microsoft.VisualBasic.Compatibility.VB6.GetItemString(ListName, index)
                PrintLine(150, SaveString)
            Next index

            FileClose(150)

        End If
        MouseDefault()
        MsgBox("File " & strFileName & " saved.", MsgBoxStyle.OKOnly + MsgBoxStyle.Information, strAppName)
        Exit Sub
Error_Handler:
        MouseDefault()
        MsgError()
        ' After a write error the first close fails again on what was not written; the second
        ' frees the file number.
        On Error GoTo -1
        On Error Resume Next
        FileClose(150)
        FileClose(150)
    End Sub

    ''' <summary>
    ''' Lines are added after any items already in the list, which is not cleared first. Refreshing
    ''' after each line makes the list redraw while a long file loads.
    ''' </summary>
    Public Sub File2List(ByRef ListName As Windows.Forms.ListBox, ByRef strFileName As String)
        On Error GoTo Error_Handler
        Dim CargarString As String
        MouseWait()

        FileOpen(160, strFileName, OpenMode.Input)

        Do While Not EOF(160)
            CargarString = LineInput(160)
            ListName.Items.Add(CargarString)
            ListName.Refresh()
        Loop
        FileClose(160)
        MouseDefault()
        Exit Sub
Error_Handler:
        MouseDefault()
        MsgError()
    End Sub

    ''' <summary>
    ''' Lines that are empty or contain only spaces are skipped. A kept line is added untrimmed, so
    ''' its original leading and trailing spaces stay in the list.
    ''' </summary>
    Public Sub ServerFile2List(ByRef ListName As Windows.Forms.ListBox, ByRef strFileName As String)
        On Error GoTo Error_Handler
        Dim CargarString As String
        Dim TrimString As String
        MouseWait()

        FileOpen(160, strFileName, OpenMode.Input)

        Do While Not EOF(160)
            CargarString = LineInput(160)
            TrimString = Trim(CargarString)
            If Len(TrimString) > 0 Then
                ListName.Items.Add(CargarString)
                ListName.Refresh()
            End If
        Loop
        FileClose(160)
        MouseDefault()
        Exit Sub
Error_Handler:
        MouseDefault()
        MsgError()
    End Sub

    ''' <summary>
    ''' Builds the result from the last character back to the first, so "abc" becomes "cba" and an
    ''' empty string stays empty.
    ''' </summary>
    Public Function InvertString(ByRef strString As String) As String
        Dim index As Short
        Dim InverString As String
        InverString = ""
        For index = Len(strString) To 1 Step -1
            InverString = InverString & Mid(strString, index, 1)
        Next
        InvertString = InverString
    End Function

    ''' <summary>
    ''' InStrRev returns 0 when there is no backslash, so Mid then starts at 1 and the whole trimmed
    ''' input is returned. For example, C:\a\b.txt gives b.txt, and a path ending in a backslash
    ''' gives an empty string.
    ''' </summary>
    Public Function ExtractFileName(ByVal vStrFullPath As String) As String
        Dim vintPos As Short
        vintPos = InStrRev(vStrFullPath, "\")
        ExtractFileName = Trim(Mid(vStrFullPath, vintPos + 1))
    End Function

    Public Function PingMachine(ByRef strComputer As String) As Boolean
        On Error GoTo Error_Handler
        MouseWait()
        ' Backslashes are doubled and single quotes escaped so the host name fits inside the
        ' quoted WQL string. The result comes from the last row returned, and with no rows the
        ' function keeps its default of False.
        For Each objPing As Object In GetObject("winmgmts:{impersonationLevel=impersonate}").ExecQuery("select * from Win32_PingStatus where address = '" & Replace(Replace(strComputer, "\", "\\"), "'", "\'") & "'")
            ' A null StatusCode, for instance when the address cannot be resolved, counts as
            ' unreachable, just like any nonzero code.
            If IsDBNull(objPing.StatusCode) Or objPing.StatusCode <> 0 Then
                PingMachine = False
            Else
                PingMachine = True
            End If
        Next
        MouseDefault()
        Exit Function
Error_Handler:
        MouseDefault()
        ' Any WMI error, such as a failed connection or query, reports the host as unreachable
        ' instead of raising.
        PingMachine = False
    End Function

    ''' <summary>
    ''' Blocks for the given number of seconds while still processing window messages. It uses a
    ''' named waitable timer shared by every caller that uses the same assembly name.
    ''' </summary>
    Public Sub Wait(ByRef lNumberOfSeconds As Integer)
        Const NULL As Integer = 0
        Dim dblTicks As Double
        Dim dblLowTicks As Double
        Dim TWO_TO_32 As Double
        Dim liDueTime As FILETIME
        Dim hTimer As Integer
        Dim retval As Integer
        Dim lpTimerName As String
        ' A nonzero bManualReset makes a manual-reset timer, which stays signaled once its due
        ' time passes instead of resetting when a wait ends.
        Const manualReset As Integer = -1
        lpTimerName = My.Application.Info.AssemblyName & "Timer"
        hTimer = CreateWaitableTimer(NULL, manualReset, lpTimerName)
        ' Only a newly created timer is first armed with a due time of -1, one tick relative. If a
        ' timer of this name already existed, this step is skipped.
        If Err.LastDllError <> ERROR_ALREADY_EXISTS Then
            liDueTime.dwLowDateTime = -1
            liDueTime.dwHighDateTime = -1
            SetWaitableTimer(hTimer, liDueTime, 0, 0, 0, 0)
        End If
        TWO_TO_32 = 4294967296.0#
        ' Converts seconds to 100-nanosecond ticks, which is seconds times 10,000,000.
        dblTicks = lNumberOfSeconds * 1000.0# * 10000
        ' Due time is negative, so it is relative, in 100 ns ticks split into two signed 32-bit
        ' halves. For 5 seconds, dblTicks is 50,000,000, the high half is -1 and the low half is
        ' -50,000,000, which together read as -50,000,000.
        liDueTime.dwHighDateTime = -CInt(dblTicks / TWO_TO_32) - 1
        dblLowTicks = -TWO_TO_32 * (dblTicks / TWO_TO_32 - Fix(dblTicks / TWO_TO_32))
        ' The high half starts from a rounded quotient, so a low half below the Int32 range is
        ' corrected here. For 300 seconds, dblTicks is 3,000,000,000 and the high half starts at
        ' -2. The low half is then -3,000,000,000, so it becomes 1,294,967,296 and the high half
        ' becomes -1. Read together, the two halves give -1 × 4,294,967,296 + 1,294,967,296 =
        ' -3,000,000,000.
        If (dblLowTicks < -2147483648.0#) Then
            dblLowTicks = TWO_TO_32 + dblLowTicks
            liDueTime.dwHighDateTime = liDueTime.dwHighDateTime + 1
        End If
        liDueTime.dwLowDateTime = CInt(dblLowTicks)
        SetWaitableTimer(hTimer, liDueTime, 0, 0, 0, 0)
        '      The message loop below will wait for either a Windows message or the
        '      timer signal. The use of MsgWaitForMultipleObjects is important since
        '      continuing to process Windows messages is imperative when there're other
        '      Windows being created/used besides the splash form (if there are other
        '      forms). When a form is created/shown the from code (e.g. Form_Load event)
        '      does not complete until Windows indicates that the form is created and 
        '      visible. Failure to continue processing Windows messages will prevent 
        '      this from happening.
        Do
            ' Passes the single timer handle by reference as a one-element array. A return of
            ' WAIT_OBJECT_0 means the timer fired, while any other return, such as queued input,
            ' pumps messages and waits again.
            retval = MsgWaitForMultipleObjects(1, hTimer, 0, INFINITE, QS_ALLINPUT)
            System.Windows.Forms.Application.DoEvents()
        Loop While retval <> WAIT_OBJECT_0
        ' Closing the handle releases this caller's reference to the named timer.
        CloseHandle(hTimer)
    End Sub


    ''' <summary>
    ''' Returns the TEMP environment variable as it stands, which is an empty string when it is not
    ''' set.
    ''' </summary>
    Public Function TempDirectory() As String
        TempDirectory = Environ("TEMP")
    End Function

    Public Function FolderExists(ByRef strFolder As String) As Boolean
        On Error Resume Next
        Dim fso As Object
        ' The FileSystemObject is created by late binding, so its FolderExists method is resolved
        ' at run time.
        fso = CreateObject("Scripting.FileSystemObject")
        If CBool(fso.FolderExists(strFolder)) = True Then
            Return (True)
        Else
            Return (False)
        End If
    End Function

    ''' <summary>
    ''' Creates only one folder level. Any failure, such as an existing folder or a missing parent,
    ''' jumps to EH and returns silently, so the caller cannot tell whether the folder was made.
    ''' </summary>
    Public Sub CreateFolder(ByRef strFolderName As String)
        Dim fso As New FileSystemObject
        Dim newFolder As Scripting.Folder
        On Error GoTo EH
        newFolder = fso.CreateFolder(strFolderName)
        newFolder = Nothing
        fso = Nothing
        Exit Sub
EH:
        Exit Sub
        Resume Next
    End Sub

    Public Sub MoveLogEnd(ByRef ListName As Windows.Forms.ListBox)
        ' Selecting the last item scrolls the list so the newest entry is visible. For an empty
        ' list the index is -1, which clears the selection.
        ListName.SelectedIndex = ListName.Items.Count - 1
    End Sub

    ''' <summary>
    ''' Builds the whole CSV text in memory and then writes it to sFile. Columns with zero width are
    ''' left out because bShowAll is False. It never throws; it returns either a saved message or
    ''' the exception's message.
    ''' </summary>
    Public Function ListViewToCSV(ByVal oLV As ListView, ByVal sFile As String) As String
        Dim sText As String
        Dim sQuote As String
        Dim sDeli As String
        Dim sRow As String
        Dim fi As FileInfo
        Dim fs As FileStream
        Dim sw As StreamWriter
        Dim bShowAll As Boolean
        Dim iCol As Integer
        Dim oLI As ListViewItem
        bShowAll = False
        Try
            sText = ""
            sQuote = Chr(34)
            sDeli = Chr(34) & ","
            sRow = ""
            'Create Header
            For iCol = 0 To oLV.Columns.Count - 1
                If bShowAll Or oLV.Columns(iCol).Width > 0 Then
                    ' Header cells are always quoted, with their spaces removed, so a column
                    ' titled "File Name" is written as "FileName".
                    sRow = sRow & sQuote & _
                        Replace(oLV.Columns(iCol).Text, " ", "") & _
                        sDeli
                End If
            Next
            ' DropChar removes the trailing comma. If no column is visible, sRow is empty,
            ' DropChar raises, and the Catch returns that error message.
            sText = sText & DropChar(sRow) & vbCrLf
            'Create Rows
            For Each oLI In oLV.Items
                sRow = ""
                ' Row cells are indexed by subitem and checked against the column of the same
                ' index. For cells 12, a,b and say "hi", the row becomes 12,"a,b","say ""hi""".
                For iCol = 0 To oLI.SubItems.Count - 1
                    If bShowAll Or oLV.Columns(iCol).Width > 0 Then
                        ' Numeric cells without a comma are written bare and all other cells are
                        ' quoted, their quotes doubled. Each cell ends in a comma that DropChar removes.
                        sRow = sRow + _
                        IIf(IsNumeric(oLI.SubItems(iCol).Text) And InStr(oLI.SubItems(iCol).Text, ",") = 0, _
                        oLI.SubItems(iCol).Text & ",", sQuote & _
                        Replace(oLI.SubItems(iCol).Text, sQuote, sQuote & sQuote) & sDeli)
                    End If

                Next
                sText = sText & DropChar(sRow) & vbCrLf
            Next
            fi = New FileInfo(sFile)
            If fi.Exists Then
                fi.Delete()
            End If
            ' FileMode.CreateNew fails when the file exists, so the existing file is deleted just
            ' before.
            fs = New FileStream(sFile, FileMode.CreateNew, FileAccess.Write)
            sw = New StreamWriter(fs)
            sw.Write(sText)
            sw.Flush()
            sw.Close()
            fs.Close()
            ListViewToCSV = "File " & sFile & " Saved"
        Catch ex As Exception
            ListViewToCSV = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Trims spaces from both ends and then drops the last iCharToDrop characters. A string shorter
    ''' than that makes Left raise, and the exception is rethrown to the caller.
    ''' </summary>
    Private Function DropChar(ByVal sText As String, _
        Optional ByVal iCharToDrop As Integer = 1) As String
        Try
            Dim sValue As String
            sValue = Trim(LTrim(sText))
            sValue = Left(sValue, sValue.Length - iCharToDrop)
            Return sValue
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Reads a comma-separated file into a list view that must already have at least five columns.
    ''' Rows are added after existing items, and quote marks in the file are not removed from the
    ''' cells.
    ''' </summary>
    Public Sub File2ListView(ByRef ListName As ListView, ByRef strFileName As String)
        Dim LineaString As String
        Dim itmX As New ListViewItem
        Dim stcom1 As Integer
        Dim stcom2 As Integer
        Dim stcom3 As Integer
        Dim stcom4 As Integer
        Dim stH1 As String
        Dim stH2 As String
        Dim stH3 As String
        Dim stH4 As String
        Dim stH5 As String
        On Error GoTo Error_Handler
        MouseWait()
        FileOpen(160, strFileName, OpenMode.Input)
        ' The first line is read and discarded as a header. An empty file makes this read raise,
        ' which the handler passes on.
        LineaString = LineInput(160)

        Do While Not EOF(160)
            LineaString = LineInput(160)

            ' Each line must hold at least four commas. Fewer leave InStr at 0 and the Mid lengths
            ' negative, which raises an exception; the handler closes the file and hands it on.
            stcom1 = InStr(LineaString, ",")
            stcom2 = InStr(stcom1 + 1, LineaString, ",")
            stcom3 = InStr(stcom2 + 1, LineaString, ",")
            stcom4 = InStr(stcom3 + 1, LineaString, ",")
            stH1 = Trim(Left(LineaString, stcom1 - 1))
            stH2 = Trim(Mid(LineaString, stcom1 + 1, stcom2 - stcom1 - 1))
            stH3 = Trim(Mid(LineaString, stcom2 + 1, stcom3 - stcom2 - 1))
            stH4 = Trim(Mid(LineaString, stcom3 + 1, stcom4 - stcom3 - 1))
            ' The fifth field takes the rest of the line, so any further commas stay inside it.
            stH5 = Trim(Mid(LineaString, stcom4 + 1, LineaString.Length - stcom4))

            itmX = ListName.Items.Add(stH1)
            itmX.SubItems.Add(stH2)
            itmX.SubItems.Add(stH3)
            itmX.SubItems.Add(stH4)
            itmX.SubItems.Add(stH5)

            ListName.Refresh()

        Loop
        FileClose(160)
        MouseDefault()
        ' A width of -2 sizes a column to fit both its header and its contents. The third column
        ' is instead fixed at 350 pixels.
        ListName.Columns(0).Width = -2
        ListName.Columns(1).Width = -2
        ListName.Columns(2).Width = 350
        ListName.Columns(3).Width = -2
        ListName.Columns(4).Width = -2
        ListName.Refresh()
        Exit Sub
Error_Handler:
        ' Closes file 160 before rethrowing the current error as an exception, so the caller has
        ' to handle it.
        FileClose(160)
        MouseDefault()
        Throw Err.GetException()
    End Sub

    ''' <summary>
    ''' Each character is XORed with a key character, cycling through the key. With a
    ''' three-character key, positions 1, 2, 3 and 4 use key characters 1, 2, 3 and 1. Running the
    ''' result through again with the same key restores the original text, because XOR undoes
    ''' itself.
    ''' </summary>
    Public Function Transform(ByVal text As String, ByVal key As String) As String
        On Error Resume Next
        Dim lenKey As Integer
        Dim place As Integer
        Transform = ""
        For place = 1 To Len(text) Step 1
            ' A remainder of 0 marks the last character of the key, so it is turned into Len(key),
            ' which keeps the index within 1 to Len(key).
            lenKey = place Mod Len(key)
            If lenKey = 0 Then
                lenKey = Len(key)
            End If
            Transform = Transform + Chr(Asc(Mid(key, lenKey, 1)) Xor Asc(Mid(text, place, 1)))
        Next place
    End Function

End Module
