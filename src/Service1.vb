' Runs a Windows service that watches root/wmi for GARNELIA_EVENT notifications and turns selected
' event codes into entries in a custom event log. OnStart reads the baseboard product to decide
' how code 250 is treated, and then resolves the GARNELIA_GET instance. Only if that succeeds does
' it attach HandleEvent and start the watcher. Each event calls GetEvent on the stored instance,
' and codes 80 and 81 are written to OutLog.
Imports System.ServiceProcess
Imports System.Management

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    Private Getevdata As WbemScripting.SWbemObject
    Private method As WbemScripting.SWbemMethod
    Private inParam As WbemScripting.SWbemObject
    Private data As String

    ''' <summary>
    ''' These are built when the object is created but stay idle until OnStart gives them a query
    ''' and a scope.
    ''' </summary>
    Private query As New Management.EventQuery()
    Private NewScope As New Management.ManagementScope("root/wmi")
    Dim watcher As New Management.ManagementEventWatcher()

    ''' <summary>
    ''' WatchWMI sets this flag, and it decides whether OnStart subscribes to events at all.
    ''' </summary>
    Private StartWMI As Boolean
    Private Delay As Boolean
    ''' <summary>
    ''' This private field hides the module-level GetWmi, so code in this class never assigns the
    ''' module's one.
    ''' </summary>
    Private GetWmi As Object
    Private obj As Object
    Private Product As String
    ''' <summary>
    ''' CheckProduct sets this to False for four listed board products and to True for any other
    ''' board.
    ''' </summary>
    Private WMI250 As Boolean
    Private EventCount As Integer
    Public Const WM_COPYDATA As Integer = &H4A
    Public Structure CopyDataStruct
        Dim dwData As Integer
        Dim cbData As Integer
        Dim lpData As IntPtr
    End Structure
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SendMessage")> _
    Public Shared Function SendMessage(ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun As System.ServiceProcess.ServiceBase()

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.OutLog = New System.Diagnostics.EventLog()
        Me.InLog = New System.Diagnostics.EventLog()
        CType(Me.OutLog, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.InLog, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'OutLog
        '
        Me.OutLog.Log = "EsOutLog"
        Me.OutLog.Source = "EsServiceOut"
        '
        'InLog
        '
        Me.InLog.Log = "EsInLog"
        Me.InLog.Source = "EsServiceIn"
        '
        'Service1
        '
        Me.CanHandlePowerEvent = True
        Me.CanHandleSessionChangeEvent = True
        Me.CanPauseAndContinue = True
        Me.CanShutdown = True
        Me.ServiceName = "PowerBiosServer"
        CType(Me.OutLog, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.InLog, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    Public WithEvents OutLog As System.Diagnostics.EventLog
    Public WithEvents InLog As System.Diagnostics.EventLog

    ''' <summary>
    ''' The order matters: WMI250 must be set before events arrive, and GarneliaOBJ must exist
    ''' before HandleEvent can call GetEvent on it.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        CheckProduct()
        WatchWMI()
        If StartWMI Then
            query.QueryString = "SELECT * FROM GARNELIA_EVENT"
            watcher.Scope = NewScope
            watcher.Query = query
            AddHandler watcher.EventArrived, AddressOf HandleEvent
            watcher.Start()
        End If
    End Sub

    Protected Overrides Sub OnStop()
        watcher.Stop()
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' With this set to False, the base class writes no automatic start and stop entries.
        Me.AutoLog = False
        EventCount = 0
        ' Creating an event source can fail without administrative rights, and the error is
        ' swallowed so that construction goes on.
        Try
            If Not System.Diagnostics.EventLog.Exists("EsInLog") Then
                System.Diagnostics.EventLog.CreateEventSource("EsServiceIn", "EsInLog")
            End If
            If Not System.Diagnostics.EventLog.SourceExists("EsOutLog") Then
                System.Diagnostics.EventLog.CreateEventSource("EsServiceOut", "EsOutLog")
            End If
        Catch
        End Try
        ' Every construction empties both logs and lets new entries overwrite old ones, with zero
        ' minimum retention days.
        Try
            OutLog.Clear()
            OutLog.ModifyOverflowPolicy(OverflowAction.OverwriteAsNeeded, 0)
            InLog.Clear()
            InLog.ModifyOverflowPolicy(OverflowAction.OverwriteAsNeeded, 0)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Calls GetEvent on GarneliaOBJ, so WatchWMI must have succeeded first; otherwise GarneliaOBJ
    ''' is Nothing.
    ''' </summary>
    Private Sub HandleEvent(ByVal sender As Object, ByVal e As EventArrivedEventArgs)
        Getevdata = GarneliaOBJ.ExecMethod_("GetEvent")
        ' Data is stored in a String, so the numeric comparisons below rely on late-bound
        ' conversion.
        value = Getevdata.Properties_.Item("Data", 0).Value
        If value = 250 And Not WMI250 Then Exit Sub
        ' For example, Data 80 becomes "Arg001^80" in OutLog, while a code such as 12 writes
        ' nothing.
        If value = 80 Or value = 81 Then
            value = "Arg001^" & value
            OutLog.WriteEntry(value)
        End If
    End Sub

    ''' <summary>
    ''' Keeps only the message of the latest InLog entry passed to this handler.
    ''' </summary>
    Private Sub InLog_EntryWritten(ByVal sender As Object, ByVal e As System.Diagnostics.EntryWrittenEventArgs) Handles InLog.EntryWritten
        data = e.Entry.Message
    End Sub

    Private Sub WatchWMI()

        Try
            ' Both GetObject and InstancesOf are late-bound, so a missing class fails at run time
            ' and is caught below.
            GetWmi = GetObject("winmgmts:root/wmi")
            AcpiFunction = GetWmi.InstancesOf("GARNELIA_GET")
            ' With several GARNELIA_GET instances, only the last one's path is kept.
            For Each GarneliaOBJ In AcpiFunction
                TempPath = GarneliaOBJ.Path_.RelPath
            Next
            ' The object is re-fetched through its relative path to get a fresh handle for later
            ' ExecMethod_ calls.
            GarneliaOBJ = GetWmi.Get(TempPath)
            OutLog.WriteEntry("s:Es Start")
            StartWMI = True
            Exit Sub
        Catch
            OutLog.WriteEntry("Query WMI fail")
            StartWMI = False
        End Try
    End Sub

    Private Sub CheckProduct()
        ' Product is overwritten on each pass, so only the last board's name, with a trailing
        ' CRLF, is tested. For example, "X8100" gives WMI250 = False.
        GetWmi = GetObject("winmgmts:").InstancesOf("Win32_BaseBoard")
        For Each obj In GetWmi
            Product = obj.Product & vbCrLf
        Next
        If Product.Contains("M980NU") Or Product.Contains("X8100") Or Product.Contains("R130T") Or Product.Contains("M740K") Then
            WMI250 = False
        Else
            WMI250 = True
        End If
    End Sub

    Private Sub OutLog_EntryWritten(ByVal sender As Object, ByVal e As System.Diagnostics.EntryWrittenEventArgs) Handles OutLog.EntryWritten

    End Sub
End Class
