Namespace AlraTro

    'Runs the tasks of schedule.xml in the shared folder on a timer
    Public Class clsScheduleEngine

        Inherits clsSettingDoc

        ''' <summary>
        ''' Every RunDate, in schedule.xml and in the history, is stored to whole seconds with no
        ''' time zone.
        ''' </summary>
        Private Const DateFormat As String = "yyyy-MM-ddTHH:mm:ss"

        'RunDate is written the same way whatever the machine's culture
        Private Shared ReadOnly DateCulture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        ''' <summary>
        ''' Must name an existing XML file with a root element before a task falls due, because
        ''' RunTask loads it and adds to its root.
        ''' </summary>
        Public HistoryFile As String

        Private xTimer As Threading.Timer

        ''' <summary>
        ''' Guards xTimer and the whole schedule pass. Timer ticks therefore never run CheckSchedule
        ''' side by side, and StopTimer waits for a running pass to finish.
        ''' </summary>
        Private TimerLock As New Object

        Public Sub New()
            LoadDoc(AlraTroShared.SharedFolder & "schedule.xml", "Schedule")
        End Sub

        Public Sub SaveScheduleFile()
            SaveDoc()
        End Sub

        'Moves every RunDate up to now, skipping the runs missed while the service was stopped
        Public Sub RefreshRunDate()
            Dim TimeNow As Date = Now
            For Each xTask As XElement In xDoc.Root.<Task>
                Dim RunDate As Date = TimeNow
                ' A missing or empty RunDate reads as "", so the task becomes due now.
                If xTask.<RunDate>.Value <> "" Then RunDate = Date.ParseExact(xTask.<RunDate>.Value, DateFormat, DateCulture)
                Dim Interval As Integer = TaskInterval(xTask)
                If RunDate < TimeNow AndAlso Interval > 0 Then
                    ' Adds whole intervals until RunDate is at or past now. For example, 4327
                    ' minutes late with Interval 60 gives 4327/60 = 72.1, ceiling 73, so 4380
                    ' minutes are added and the task lands 53 minutes ahead. Tasks with Interval 0
                    ' keep their past date.
                    RunDate = RunDate.AddMinutes(Math.Ceiling((TimeNow - RunDate).TotalMinutes / Interval) * Interval)
                End If
                xTask.SetElementValue("RunDate", RunDate.ToString(DateFormat, DateCulture))
            Next
            SaveDoc()
        End Sub

        Public Sub StartTimer()
            SyncLock TimerLock
                ' A due time of 0 runs the first check at once, then every 2000 ms.
                xTimer = New Threading.Timer(AddressOf CheckSchedule, Nothing, 0, 2000)
            End SyncLock
        End Sub

        Public Sub StopTimer()
            SyncLock TimerLock
                If xTimer IsNot Nothing Then xTimer.Dispose()
                ' Clearing xTimer inside the lock makes a callback that is already queued return
                ' at its Nothing check.
                xTimer = Nothing
            End SyncLock
        End Sub

        Private Function TaskInterval(ByVal xTask As XElement) As Integer
            Dim Interval As Integer
            ' TryParse leaves 0 for a missing or non-numeric Interval, and both callers treat 0 as
            ' never scheduled.
            Integer.TryParse(xTask.<Interval>.Value, Interval)
            Return Interval
        End Function

        'Runs each task whose RunDate has come, records it in HistoryFile and moves it on by its Interval
        Private Sub CheckSchedule(ByVal State As Object)
            SyncLock TimerLock
                If xTimer Is Nothing Then Return
                Try
                    For Each xTask As XElement In xDoc.Root.<Task>
                        Dim Interval As Integer = TaskInterval(xTask)
                        ' ParseExact throws on an empty or malformed RunDate. That ends this pass,
                        ' so later tasks wait for the next tick.
                        Dim RunDate As Date = Date.ParseExact(xTask.<RunDate>.Value, DateFormat, DateCulture)
                        If Interval > 0 AndAlso RunDate <= Now Then
                            RunTask(xTask)
                            ' The next date counts from the scheduled RunDate, not from now. A
                            ' task that is far behind runs once per tick until it catches up.
                            xTask.SetElementValue("RunDate", RunDate.AddMinutes(Interval).ToString(DateFormat, DateCulture))
                            ' Saving after each run keeps schedule.xml current even if a later
                            ' task throws.
                            SaveDoc()
                        End If
                    Next
                Catch ex As Exception
                    AlraTroShared.WriteEventError("AlraTro Engine", "Error on Schedule=" & ex.Message)
                End Try
            End SyncLock
        End Sub

        Private Sub RunTask(ByVal xTask As XElement)
            Dim Result As String = "Started"
            Dim StartDate As Date = Now
            Try
                Dim xInfo As New ProcessStartInfo(xTask.<Command>.Value, xTask.<Arguments>.Value)
                xInfo.UseShellExecute = False
                ' The process is not waited for. Result records only "Started" or the exception
                ' message from the start attempt.
                Process.Start(xInfo).Dispose()
            Catch ex As Exception
                Result = ex.Message
            End Try
            Dim xHistory As XDocument = XDocument.Load(HistoryFile)
            xHistory.Root.Add(<Run><Name><%= xTask.<Name>.Value %></Name><RunDate><%= StartDate.ToString(DateFormat, DateCulture) %></RunDate><Result><%= Result %></Result></Run>)
            xHistory.Save(HistoryFile)
        End Sub

    End Class

End Namespace
