' Pairs a socket with an AutoResetEvent so both travel together as one object.
Imports System.Net.Sockets
Imports System.Threading

Friend Class ConnectState
    Public Property socket As Socket
    Public Property evt As AutoResetEvent
End Class
