Imports HPPSPCleaner.modInit15

' Shows how a form of the program calls the module: it loads a server list (the first argument),
' pings each name, and writes each answer to the program's log and to a log list box.
Module Example
    Sub Main(ByVal args As String())
        LoadApp()
        Dim window As New Form With {.Text = strAppFull, .Width = 720, .Height = 300}
        Dim servers As New ListBox With {.Dock = DockStyle.Left, .Width = 220}
        Dim log As New ListBox With {.Dock = DockStyle.Fill}
        window.Controls.AddRange(New Control() {log, servers})
        AddHandler window.Shown, Sub()
                                     ServerFile2List(servers, args(0))
                                     Dim logFile As String = ""
                                     For Each server As String In servers.Items
                                         Dim answer As String = server & ": " & If(PingMachine(server), "answers", "no answer")
                                         SaveLog(logFile, answer)
                                         log.Items.Add(answer)
                                         MoveLogEnd(log)
                                     Next
                                     log.Items.Add("Log: " & logFile)
                                     MoveLogEnd(log)
                                 End Sub
        Application.Run(window)
    End Sub
End Module
