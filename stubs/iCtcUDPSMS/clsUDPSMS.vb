' Stand-in for the iCtcUDPSMS SMS gateway client (not served by any registry). It sends each
' request to the gateway's host and port as one UTF-8 UDP datagram, fields separated by "|":
'   SMS|<service id>|<mobile>|<message>     (QuickSendSMS)
'   POLL                                    (PollSMSDB)
Imports System.Net.Sockets
Imports System.Text

Namespace iCtcUDPSMS
    Public Class clsUDPSMS
        Private ReadOnly _Host As String, _Port As Integer
        Private _Client As New UdpClient()

        Public Sub New(ByVal Host As String, ByVal Port As Integer)
            _Host = Host
            _Port = Port
        End Sub

        Public Function QuickSendSMS(ByVal Mobile As String, ByVal Message As String, ByVal ServiceID As Integer) As Boolean
            If String.IsNullOrEmpty(Mobile) Then Return False
            Return Send("SMS|" & ServiceID & "|" & Mobile & "|" & Message)
        End Function

        Public Function PollSMSDB() As Boolean
            Return Send("POLL")
        End Function

        Public Sub Terminate()
            If _Client IsNot Nothing Then _Client.Close()
            _Client = Nothing
        End Sub

        Private Function Send(ByVal Datagram As String) As Boolean
            Try
                Dim Data() As Byte = Encoding.UTF8.GetBytes(Datagram)
                Return _Client.Send(Data, Data.Length, _Host, _Port) = Data.Length
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class
End Namespace
