Imports System.ComponentModel
Imports System.IO
Imports System.ServiceProcess
Imports System.Threading
Imports Xunit

' One class, so that the tests, which set the process's environment, run one at a time.
Public Class ServiceTests
    Implements IDisposable

    ''' <summary>
    ''' A random temporary folder gives each test a fresh repository, and Dispose removes it with
    ''' everything under it.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    ' Each test gets its own WMI repository, with one baseboard and no BIOS, and event-log folder.
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(folder, "root/wmi"))
        Directory.CreateDirectory(Path.Combine(folder, "root/cimv2"))
        File.WriteAllText(Path.Combine(folder, "root/cimv2/Win32_BaseBoard"), "Tag=Base Board;Product=M980NU" & vbLf)
        ' The stub WbemScripting reads its repository from this variable, so the service's WMI
        ' lookups resolve to this folder.
        Environment.SetEnvironmentVariable("WBEM_REPOSITORY", folder)
        ' With a "local:" path, Mono keeps the event log as files under the folder's log
        ' subfolder, so one test's entries never reach the next.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(folder, "log"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Exposes Service1's protected OnStart and OnStop so the tests can drive the service without a
    ''' service controller.
    ''' </summary>
    Private Class HostedService
        Inherits Service1

        Public Sub StartService()
            OnStart(Nothing)
        End Sub

        Public Sub StopService()
            OnStop()
        End Sub
    End Class

    Private Function StartService(ByVal withBios As Boolean) As HostedService
        ' The GARNELIA_GET instance under root/wmi stands for the BIOS; without it, starting logs
        ' "Query WMI fail" in place of "s:Es Start".
        If withBios Then File.WriteAllText(Path.Combine(folder, "root/wmi/GARNELIA_GET"), "InstanceName=ACPI\PNP0C14\0_0" & vbLf)
        Dim service As New HostedService()
        service.StartService()
        Return service
    End Function

    Private Sub AppendEvent(ByVal data As String)
        ' Each appended line is one BIOS event: the stub watcher polls about every 100 ms and
        ' raises EventArrived once per new line, and GetEvent returns that line's text as Data.
        File.AppendAllText(Path.Combine(folder, "root/wmi/GARNELIA_EVENT"), data & vbLf)
    End Sub

    ' Waits up to five seconds for count entries in EsOutLog, then gives all of their messages.
    Private Function OutLog(ByVal count As Integer) As String()
        ' Fifty waits of 100 ms make up the five seconds; after a timeout, the entries logged so
        ' far are still returned so the assertion shows what did arrive.
        For i = 1 To 50
            If New EventLog("EsOutLog").Entries.Count >= count Then Exit For
            Thread.Sleep(100)
        Next
        Return New EventLog("EsOutLog").Entries.Cast(Of EventLogEntry)().Select(Function(entry) entry.Message).ToArray()
    End Function

    <Fact>
    Public Sub StartLogsWhetherTheBiosAnswers()
        StartService(False).StopService()
        Assert.Equal({"Query WMI fail"}, OutLog(1))
        StartService(True)
        Assert.Equal({"s:Es Start"}, OutLog(1))
    End Sub

    <Fact>
    Public Sub RelaysOnlyEvents80And81()
        Dim service = StartService(True)
        AppendEvent("80")
        AppendEvent("5")
        AppendEvent("81")
        ' Event 5 is dropped, so only three entries appear: the start line, then 80 and 81 in the
        ' order they were appended, each prefixed "Arg001^".
        Assert.Equal({"s:Es Start", "Arg001^80", "Arg001^81"}, OutLog(3))
        service.StopService()
    End Sub

    <Fact>
    Public Sub StopEndsTheRelay()
        StartService(True).StopService()
        AppendEvent("80")
        ' The sleep covers about ten of the watcher's poll cycles, so an event still relayed after
        ' Stop would show up as a second entry.
        Thread.Sleep(1000)
        Assert.Equal({"s:Es Start"}, OutLog(1))
    End Sub

    <Fact>
    Public Sub InstallerRegistersEnergySaveUtilityServer()
        ' RunInstaller(True) is what lets installer tools pick up this class when the service is
        ' installed.
        Assert.True(GetType(ProjectInstaller).GetCustomAttributes(False).OfType(Of RunInstallerAttribute)().Single().RunInstaller)
        Dim installers = New ProjectInstaller().Installers
        Assert.Equal(ServiceAccount.LocalSystem, installers.OfType(Of ServiceProcessInstaller)().Single().Account)
        Dim service = installers.OfType(Of ServiceInstaller)().Single()
        Assert.Equal("EnergySaveUtilityServer", service.ServiceName)
        Assert.Equal(ServiceStartMode.Automatic, service.StartType)
    End Sub
End Class
