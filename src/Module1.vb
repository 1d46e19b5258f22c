' Holds state and native declarations shared with Service1: WatchWMI fills AcpiFunction,
' GarneliaOBJ and TempPath, and HandleEvent then uses GarneliaOBJ and stores each event code in
' value.
Imports System.Management
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.ServiceProcess


Module Module1

    Public GetWmi As WbemScripting.SWbemServices

    Public AcpiFunction As WbemScripting.SWbemObjectSet

    ''' <summary>
    ''' Points at the GARNELIA_GET instance found last by WatchWMI; every HandleEvent call invokes
    ''' GetEvent on it.
    ''' </summary>
    Public GarneliaOBJ As WbemScripting.SWbemObject
    Public WithEvents GarneliaEVNT As WbemScripting.SWbemSink

    Public TempPath As String
    Public EVID As String


    ''' <summary>
    ''' Each HandleEvent call overwrites this value.
    ''' </summary>
    Public value As String

    Public Declare Function mciSendString% Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnstring As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer)

    ''' <summary>
    ''' The field order and the 16-bit widths match the kernel32 SYSTEMTIME layout, which is passed
    ''' by reference.
    ''' </summary>
    Public Structure SYSTEMTIME
        Public wYear As UInt16
        Public wMonth As UInt16
        Public wDayOfWeek As UInt16
        Public wDay As UInt16
        Public wHour As UInt16
        Public wMinute As UInt16
        Public wSecond As UInt16
        Public wMilliseconds As UInt16
    End Structure

    Public Declare Function SetSystemTime Lib "kernel32" (ByRef lpSystemTime As SYSTEMTIME) As UInteger

    Public Declare Function GetSystemTime Lib "kernel32" (ByRef lpSystemTime As SYSTEMTIME) As UInteger

End Module
