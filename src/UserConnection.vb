Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

'One client connection: reads the records the client writes, one after another,
'and raises LineReceived for each; SendData writes the reply, which its callers pad to its length.
'A record is a 96-character header and then as many data characters as its columns 76-79 give.
Public Class UserConnection
    Private Const HEADER_LENGTH As Integer = 96

    Private client As TcpClient
    Private userName As String

    Public Event LineReceived(ByVal sender As UserConnection, ByVal data As String)

    Public Sub New(ByVal client As TcpClient)
        Me.client = client
        Dim reader As New Thread(AddressOf ReadRecords)
        reader.IsBackground = True
        reader.Start()
    End Sub

    Public Property Name() As String
        Get
            Name = userName
        End Get
        Set(ByVal Value As String)
            userName = Value
        End Set
    End Property

    Public Sub SendData(ByVal data As String, ByVal length As Integer)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(data)
        client.GetStream.Write(bytes, 0, length)
    End Sub

    Private Sub ReadRecords()
        'the caller attaches its handler just after New: no record may go before it is there
        Do While LineReceivedEvent Is Nothing
            Thread.Sleep(10)
        Loop
        Try
            Dim header As String = ReadChars(HEADER_LENGTH)
            Do While header IsNot Nothing
                Dim recordData As String = ReadChars(CInt(Val(Mid(header, 76, 4))))
                If recordData Is Nothing Then Exit Do
                RaiseEvent LineReceived(Me, header & recordData)
                header = ReadChars(HEADER_LENGTH)
            Loop
        Catch
        End Try
        client.Close()
    End Sub

    'Reads exactly count characters; Nothing when the client has closed the connection.
    Private Function ReadChars(ByVal count As Integer) As String
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        Do While done < count
            Dim read As Integer = client.GetStream.Read(buffer, done, count - done)
            If read = 0 Then Return Nothing
            done += read
        Loop
        Return Encoding.ASCII.GetString(buffer)
    End Function
End Class
