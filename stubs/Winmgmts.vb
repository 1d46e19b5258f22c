' Stand-in for the VB runtime's GetObject with the WMI moniker (there is no COM here to bind it):
' "winmgmts:" opens root\cimv2 of the stub repository, "winmgmts:root/wmi" that namespace.
' Outside any namespace, so that the project's GetObject calls bind here before the imports.
Public Module Winmgmts
    Public Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal [Class] As String = Nothing) As Object
        Dim wmiNamespace = PathName.Substring("winmgmts:".Length)
        Return New WbemScripting.SWbemServices(WbemScripting.Folder(If(wmiNamespace = "", "root/cimv2", wmiNamespace)))
    End Function
End Module
