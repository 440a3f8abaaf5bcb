Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Holds a UDP listener and a sender; the helpers below use UTF-8 text.
''' </summary>
Public Class UDP

'set up a server
Public Class Server

    Private Core As UdpClient, _Port As Integer
    Private EndPoint As IPEndPoint

    Public Event MessageReceived(ByRef Client As Server, Data() As Byte)


    Public Sub New(ByVal Port As Integer)
        _Port = Port
        EndPoint = New IPEndPoint(IPAddress.Any, Port)
        ' Binds on all interfaces; the constructor throws if the port is already in use.
        Core = New UdpClient(EndPoint)
    End Sub

    Public Sub Start()
        'start listening for messages and copy the messages back to the client.
        'receive the data
        'handle the message
        'go back to receiving messages
        Core.BeginReceive(AddressOf PacketReceive, EndPoint)
    End Sub
    Public Sub ShutDown()
        Core.Close()
    End Sub

    ''' <summary>
    ''' Each completed receive starts the next one. After ShutDown, EndReceive throws
    ''' ObjectDisposedException, which ends the loop quietly.
    ''' </summary>
    Private Sub PacketReceive(ByVal Result As IAsyncResult)
        Try
            'define incoming end point
            Dim ep As IPEndPoint = Result.AsyncState

            'define byte array of incoming data
            Dim d() As Byte = Core.EndReceive(Result, ep)

            'raise event with data
            RaiseEvent MessageReceived(Me, d)

            'buffer for next data
            Core.BeginReceive(AddressOf PacketReceive, ep)
        Catch ex As ObjectDisposedException

        End Try
    End Sub
End Class

'set up a client
Public Class Client


    ''' <summary>
    ''' Uses a new UdpClient on every call and closes it after the send. Parse and send errors go
    ''' only to Debug output, so callers never see them. Subnet must be a literal IP address.
    ''' </summary>
    Public Sub Broadcast(ByVal Subnet As String, ByVal Port As Integer, ByVal Msg As String)
        'Create our Client object for sending data to the server.
        Dim Sender As New UdpClient

        Try
            'Grab the data from the user.
            Dim Packet() As Byte = System.Text.Encoding.UTF8.GetBytes(Msg)

            'Send on port, to the end point of our Server
            Sender.Send(Packet, Packet.Length, New IPEndPoint(IPAddress.Parse(Subnet), Port))
        Catch ex As Exception


            Debug.WriteLine(ex.Message)

        Finally
            Sender.Close()
        End Try
    End Sub

    Public Function StrToByteArray(ByVal text As String) As Byte()
        Dim encoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
        Return encoding.GetBytes(text)
    End Function

    'Converts byte array into readable
    'string
    Public Function BytesToString(ByVal data() As Byte) As String
        Dim encoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
        Return encoding.GetString(data)
    End Function


End Class
End Class
