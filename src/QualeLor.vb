Imports AlraTroCommon.AlraTro

Public Class QualeLor

    Inherits System.ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer

    Private AppDir As String

    Private AppName As String

    Private xScheduleEngine As clsScheduleEngine


    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'This method overrides the Dispose method in System.ComponentModel.Component
    'and performs cleanup before the component is reclaimed by garbage collection.
    'Default dispose code - user code can go before or after
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso Not (Me.components Is Nothing) Then
                Me.components.Dispose()
            End If

        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'This method is the main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        ' ServicesToRun = New System.ServiceProcess.ServiceBase () {New QualeLor, New MySecondUserService}
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New QualeLor}
        ' Run blocks until every listed service has stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        Me.ServiceName = "AlraTro Engine"
    End Sub

    'Start the service
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try

            ' Tracing must be set from debug.xml before any TraceSave call below. SharedFolder is
            ' joined to file names with no separator, so it must end with one.
            If IO.File.Exists(AlraTroShared.SharedFolder & "debug.xml") Then
                ProcessDebug(AlraTroShared.SharedFolder & "debug.xml")
            End If

            If AlraTroShared.TraceCommon = "Service" Then AlraTroShared.TraceSave("Service Trace Set On")
            If AlraTroShared.TraceCommon = "Service" Then AlraTroShared.TraceSave("Platform=" & AlraTroShared.GetConfigTag("Platform", "Suspended"))

            'Check the basic folders
            AlraTroShared.CheckPublicFolder()

            'Our Trace and Log may not be available before this point in time
            If AlraTroShared.TraceCommon = "Service" Then AlraTroShared.TraceSave("CheckPublicFolderCompleted")

            ' This must run after CheckPublicFolder, because the folders it relies on are created
            ' there.
            AlraTroShared.CheckHistory(False)
            If AlraTroShared.TraceCommon = "Service" Then AlraTroShared.TraceSave("CheckHistoryCompleted")

            Dim ExeName As String = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileName

            AppDir = System.IO.Path.GetDirectoryName(ExeName)
            AlraTroShared.WriteEventLog("AlraTro Engine", "Using Application Folder of " & AppDir)
            AlraTroShared.WriteEventLog("AlraTro Engine", "Using Shared Folder of " & AlraTroShared.SharedFolder)

            If AlraTroShared.TraceCommon = "Service" Then AlraTroShared.TraceSave("Event logs information saved")

            If Not IO.File.Exists(AlraTroShared.SharedFolder & "printers.xml") Then
                AlraTroShared.RebuildPrinterList()
                If AlraTroShared.TraceCommon = "Service" Then AlraTroShared.TraceSave("Printers.xml rebuilt")
            End If

            xScheduleEngine = New clsScheduleEngine
            ' The schedule file is written before the load below reads schedule.xml back from the
            ' same folder.
            xScheduleEngine.SaveScheduleFile()
            If AlraTroShared.TraceCommon = "Service" Then AlraTroShared.TraceSave("Schedule.xml created and saved")

            ' A missing Platform tag reads as "Suspended", so the service keeps running but no
            ' timer starts and no tasks run.
            If AlraTroShared.GetConfigTag("Platform", "Suspended") = "Service" Then
                xScheduleEngine.HistoryFile = AlraTroShared.SharedFolder & "ScheduleHistory.xml"
                xScheduleEngine.LoadDoc(AlraTroShared.SharedFolder & "schedule.xml", "Schedule")
                xScheduleEngine.RefreshRunDate()
                xScheduleEngine.StartTimer()
            End If


        Catch ex As Exception
            ' All startup errors end here, so the service still reports started and
            ' xScheduleEngine may be Nothing.
            AlraTroShared.WriteEventError("AlraTro Engine", "Error on Startup=" & ex.Message)
        End Try

    End Sub

    'Stop this service.
    Protected Overrides Sub OnStop()
        If AlraTroShared.TraceCommon = "Service" Then
            AlraTroShared.TraceSave("Stopping Timer")
            ' The trace page is written before the timer stops, so later trace entries are left
            ' out of it.
            AlraTroShared.SaveWebPage("ServiceTrace.html", "Service Trace Run", AlraTroShared.TraceString.ToString, False)
        End If

        ' OnStart may have failed before the engine was created.
        If xScheduleEngine IsNot Nothing Then xScheduleEngine.StopTimer()

    End Sub

    Private Sub ProcessDebug(ByVal DebugFileName As String)
        Dim xDoc As New clsSettingDoc
        Dim DebugValue As String
        xDoc.LoadDoc(DebugFileName, "DebugDoc")
        DebugValue = xDoc.GetNodeValue("DebugDoc", "DebugValue", "")
        AlraTroShared.SetTraceCommon(DebugValue)
        AlraTroShared.NewTrace("Service Debug on AlraTro Engine")
        ' The file is deleted once read, so its trace setting applies to this start only.
        If IO.File.Exists(DebugFileName) Then IO.File.Delete(DebugFileName)
    End Sub


End Class
