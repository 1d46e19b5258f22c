' Stand-in for the WMI scripting COM library (WbemScripting), which is not to be had here.
' It reads a repository of plain files in place of the board's WMI provider and its ACPI BIOS:
' the folder named by WBEM_REPOSITORY holds a folder per namespace (root/cimv2, root/wmi) and a
' file per class, one instance a line as Name=Value pairs separated by ";", the first pair the key.
' A BIOS event is a line appended to the file of the event class, GARNELIA_EVENT.
Imports System.Dynamic
Imports System.IO

Namespace WbemScripting

    Friend Module Repository
        Friend Const EventClass As String = "GARNELIA_EVENT"

        Friend Function Folder(ByVal wmiNamespace As String) As String
            Return Path.Combine(Environment.GetEnvironmentVariable("WBEM_REPOSITORY"), wmiNamespace)
        End Function

        Friend Function LineCount(ByVal file As String) As Integer
            If Not IO.File.Exists(file) Then Return 0
            Return IO.File.ReadAllLines(file).Length
        End Function
    End Module

    Public Class SWbemServices
        Private ReadOnly folder As String

        Friend Sub New(ByVal folder As String)
            Me.folder = folder
        End Sub

        ' A class with no file throws, as WMI does for a class it doesn't know.
        Public Function InstancesOf(ByVal wmiClass As String) As SWbemObjectSet
            Dim instances As New SWbemObjectSet()
            For Each line In File.ReadAllLines(Path.Combine(folder, wmiClass))
                If line <> "" Then instances.Add(New SWbemObject(folder, wmiClass, line))
            Next
            Return instances
        End Function

        Public Function [Get](ByVal relPath As String) As SWbemObject
            For Each instance In InstancesOf(relPath.Substring(0, relPath.IndexOf("."c)))
                If instance.Path_.RelPath = relPath Then
                    instance.fetched = LineCount(Path.Combine(folder, EventClass))
                    Return instance
                End If
            Next
            Throw New ArgumentException("Not found: " & relPath)
        End Function
    End Class

    Public Class SWbemObjectSet
        Inherits List(Of SWbemObject)
    End Class

    ' Its WMI properties are read late-bound too, as obj.Product.
    Public Class SWbemObject
        Inherits DynamicObject

        Private ReadOnly folder As String
        Private ReadOnly values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' GetEvent hands out the events raised after this object was got, oldest first.
        Friend fetched As Integer

        Friend Sub New(ByVal folder As String, ByVal wmiClass As String, ByVal line As String)
            Me.folder = folder
            For Each pair In line.Split(";"c)
                Dim nameValue = pair.Split(New Char() {"="c}, 2)
                values(nameValue(0)) = nameValue(1)
                If Path_ Is Nothing Then Path_ = New SWbemObjectPath(wmiClass & "." & nameValue(0) & "=""" & nameValue(1) & """")
            Next
        End Sub

        Public ReadOnly Property Path_ As SWbemObjectPath

        Public ReadOnly Property Properties_ As SWbemPropertySet
            Get
                Return New SWbemPropertySet(values)
            End Get
        End Property

        ' The BIOS's GetEvent: the oldest event not yet fetched, its data in the property Data.
        Public Function ExecMethod_(ByVal method As String) As SWbemObject
            Dim data = File.ReadAllLines(Path.Combine(folder, EventClass))(fetched)
            fetched += 1
            Return New SWbemObject(folder, "__PARAMETERS", "Data=" & data)
        End Function

        Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
            Dim value As String = Nothing
            TryGetMember = values.TryGetValue(binder.Name, value)
            result = value
        End Function
    End Class

    Public Class SWbemObjectPath
        Public ReadOnly Property RelPath As String

        Friend Sub New(ByVal relPath As String)
            Me.RelPath = relPath
        End Sub
    End Class

    Public Class SWbemPropertySet
        Private ReadOnly values As Dictionary(Of String, String)

        Friend Sub New(ByVal values As Dictionary(Of String, String))
            Me.values = values
        End Sub

        Public Function Item(ByVal name As String, Optional ByVal flags As Integer = 0) As SWbemProperty
            Return New SWbemProperty(values(name))
        End Function
    End Class

    Public Class SWbemProperty
        Public ReadOnly Property Value As Object

        Friend Sub New(ByVal value As Object)
            Me.Value = value
        End Sub
    End Class

    Public Class SWbemSink
    End Class

    Public Class SWbemMethod
    End Class
End Namespace
