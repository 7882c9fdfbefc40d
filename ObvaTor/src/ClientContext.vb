Imports System.Net.Sockets

Namespace Global.RalnodorChatClientContext

    ''' <summary>
    ''' One connected client of the ChatServer: its socket, the messages waiting to be sent to it,
    ''' and its message count for the current minute.
    ''' </summary>
    Public Class ClientContext
        Public ReadOnly Property Socket As Socket
        Public ReadOnly Property SendQueue As New Queue(Of Byte())
        Public Property RemoveFlag As Boolean
        Public Property TimeStamp As Date
        Public Property NumMessagesSentAtLastTimeStamp As Integer

        Public Sub New(ByVal ClientSocket As Socket)
            Socket = ClientSocket
        End Sub

        '_______________IsConnected_________________________________________
        ' A socket that polls readable with no data waiting has been closed
        ' by the remote side; Socket.Connected alone does not show that.
        '------------------------------------------------------------------
        Public Function IsConnected() As Boolean
            Try
                If Socket Is Nothing OrElse Not Socket.Connected Then Return False

                Return Not (Socket.Poll(0, SelectMode.SelectRead) AndAlso Socket.Available = 0)
            Catch
                Return False
            End Try
        End Function
    End Class
End Namespace
