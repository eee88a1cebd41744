Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class InboundInterface

    Public Sub New()
        ' Without an address argument, the interface defaults to the loopback address.
        IPAddress = System.Net.IPAddress.Loopback
        ResponsibleThread = Nothing
        Listener = Nothing
        ' The synchronized wrapper locks each single call, but enumerating the list across threads
        ' still needs a SyncLock on its SyncRoot.
        SocketList = ArrayList.Synchronized(New ArrayList())
    End Sub

    Public Sub New(ByVal NewAddress As IPAddress)
        IPAddress = NewAddress
        ResponsibleThread = Nothing
        Listener = Nothing
        SocketList = ArrayList.Synchronized(New ArrayList())
    End Sub

    Public IPAddress As IPAddress
    Public ResponsibleThread As Thread
    Public Listener As TcpListener
    Public SocketList As ArrayList
    ''' <summary>
    ''' Starts False, so a new instance is not marked for shutdown.
    ''' </summary>
    Public Shutdown As Boolean = False

End Class
