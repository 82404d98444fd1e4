Namespace AlraTro

    'What the AlraTro programs share: the shared folder, its config, the trace and the event log
    Public Class AlraTroShared

        ''' <summary>
        ''' Ends in a directory separator so callers build paths by plain concatenation, as in
        ''' SharedFolder &amp; "config.xml"; as a Public Shared field it can be pointed at another
        ''' folder before use.
        ''' </summary>
        Public Shared SharedFolder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "AlraTro") & IO.Path.DirectorySeparatorChar

        'The part of the program being traced; empty when tracing is off
        Public Shared TraceCommon As String = ""

        ''' <summary>
        ''' NewTrace swaps in a fresh builder, and TraceSave appends to whichever builder is
        ''' current.
        ''' </summary>
        Public Shared TraceString As New Text.StringBuilder

        ''' <summary>
        ''' Reads config.xml afresh on every call. A missing file becomes an empty Config root, so a
        ''' missing file and a missing tag both give DefaultValue.
        ''' </summary>
        Public Shared Function GetConfigTag(ByVal TagName As String, ByVal DefaultValue As String) As String
            Dim xDoc As New clsSettingDoc
            xDoc.LoadDoc(SharedFolder & "config.xml", "Config")
            Return xDoc.GetNodeValue("Config", TagName, DefaultValue)
        End Function

        Public Shared Sub SetTraceCommon(ByVal Value As String)
            TraceCommon = Value
        End Sub

        Public Shared Sub NewTrace(ByVal Title As String)
            TraceString = New Text.StringBuilder
            TraceString.AppendLine(Title)
        End Sub

        Public Shared Sub TraceSave(ByVal Text As String)
            ' Each line is prefixed with the time of day only, in 24-hour form such as "14:05:09
            ' Schedule loaded".
            TraceString.AppendLine(Now.ToString("HH:mm:ss") & " " & Text)
        End Sub

        Public Shared Sub CheckPublicFolder()
            ' CreateDirectory does nothing when the folder already exists, so it can be called on
            ' every start.
            IO.Directory.CreateDirectory(SharedFolder)
        End Sub

        Public Shared Sub CheckHistory(ByVal ClearHistory As Boolean)
            Dim HistoryName As String = SharedFolder & "ScheduleHistory.xml"
            ' "<History/>" gives the empty root element that RunTask loads and adds Run entries
            ' to. With ClearHistory False, an existing file is kept untouched.
            If ClearHistory OrElse Not IO.File.Exists(HistoryName) Then IO.File.WriteAllText(HistoryName, "<History/>")
        End Sub

        Public Shared Sub WriteEventLog(ByVal Source As String, ByVal Message As String)
            EventLog.WriteEntry(Source, Message, EventLogEntryType.Information)
        End Sub

        Public Shared Sub WriteEventError(ByVal Source As String, ByVal Message As String)
            EventLog.WriteEntry(Source, Message, EventLogEntryType.Error)
        End Sub

        Public Shared Sub RebuildPrinterList()
            Dim xPrinters As New XElement("Printers")
            For Each PrinterName As String In Drawing.Printing.PrinterSettings.InstalledPrinters
                xPrinters.Add(New XElement("Printer", PrinterName))
            Next
            ' Overwrites printers.xml with the printers installed at the time of the call.
            xPrinters.Save(SharedFolder & "printers.xml")
        End Sub

        Public Shared Sub SaveWebPage(ByVal FileName As String, ByVal Title As String, ByVal Body As String, ByVal ShowPage As Boolean)
            Dim Heading As String = Net.WebUtility.HtmlEncode(Title)
            ' Title and Body are HTML-encoded, and Body sits inside pre so its line breaks and
            ' spacing show as written.
            IO.File.WriteAllText(SharedFolder & FileName, "<html><head><title>" & Heading & "</title></head><body><h1>" & Heading & "</h1><pre>" & Net.WebUtility.HtmlEncode(Body) & "</pre></body></html>")
            ' Hands the saved file's full path to Process.Start to show the page.
            If ShowPage Then Process.Start(SharedFolder & FileName)
        End Sub

    End Class

End Namespace
