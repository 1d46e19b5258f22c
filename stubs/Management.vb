' Stand-in for System.Management's event watching, which Mono doesn't implement: the watcher
' polls the stub repository's file of its query's class and raises EventArrived for each line
' appended after Start.
Imports System.IO
Imports System.Threading

Namespace System.Management

    Public Class EventQuery
        Public Property QueryString As String
    End Class

    Public Class ManagementScope
        Friend ReadOnly NamespacePath As String

        Public Sub New(ByVal path As String)
            NamespacePath = path
        End Sub
    End Class

    Public Delegate Sub EventArrivedEventHandler(ByVal sender As Object, ByVal e As EventArrivedEventArgs)

    ''' <summary>
    ''' Carries no data, unlike System.Management's, which exposes the event as NewEvent.
    ''' </summary>
    Public Class EventArrivedEventArgs
        Inherits EventArgs
    End Class

    Public Class ManagementEventWatcher
        Public Property Scope As ManagementScope
        Public Property Query As EventQuery
        Public Event EventArrived As EventArrivedEventHandler

        Private poller As Thread
        Private running As Boolean

        Public Sub Start()
            ' The query's last word names the class file; System.Management parses the whole WQL.
            Dim words = Query.QueryString.Split(" "c)
            Dim file = Path.Combine(WbemScripting.Folder(Scope.NamespacePath), words(words.Length - 1))
            Dim seen = WbemScripting.LineCount(file)
            running = True
            poller = New Thread(Sub()
                                    While running
                                        Dim count = WbemScripting.LineCount(file)
                                        While running AndAlso seen < count
                                            seen += 1
                                            RaiseEvent EventArrived(Me, New EventArrivedEventArgs())
                                        End While
                                        Thread.Sleep(100)
                                    End While
                                End Sub)
            poller.IsBackground = True
            poller.Start()
        End Sub

        ' Once it returns, no event is raised any more.
        Public Sub [Stop]()
            running = False
            poller?.Join()
        End Sub
    End Class
End Namespace
