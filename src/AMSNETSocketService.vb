Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Math
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Threading

Public Class AMSNETSocketService
    Inherits System.ServiceProcess.ServiceBase

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase () {New AMSNETSocketService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AMSNETSocketService))
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "NotifyIcon1"
        Me.NotifyIcon1.Visible = True
        '
        'AMSNETSocketService
        '
        Me.ServiceName = "AMSNETSocketService"

    End Sub

    Private Const PORT_NUM As Integer = 39876

    Dim clients As New Hashtable


    ' Set things in motion so your service can do its work.
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        listenerThread = New Thread(AddressOf DoListen)
        listenerThread.Start()
    End Sub

    Dim listener As TcpListener
    Dim listenerThread As Thread

    ' Stop this service.
    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        listener.Stop()
    End Sub

    Private OLDDATA As String

    Private Sub ConnectUser(ByVal userName As String, ByVal sender As UserConnection)
        If clients.Contains(userName) Then
            Exit Sub
        End If

        sender.Name = userName
        clients.Add(userName, sender)
    End Sub

    Private Sub DisconnectUser(ByVal sender As UserConnection)
        clients.Remove(sender.Name)
    End Sub

    Dim Writr As UserConnection
    Dim Readr As UserConnection
    Private Sub DoListen()
        Try
            listener = New TcpListener(IPAddress.Any, PORT_NUM)
            listener.Start()

            Do
                Dim client As New UserConnection(listener.AcceptTcpClient())
                AddHandler client.LineReceived, AddressOf OnLineReceived
            Loop
        Catch ex As Exception
            UpdateLogFile("AMSNETSocketService.DoListen stopped listening on port " & PORT_NUM & ":" & Now.ToString & " " & ex.Message)
        End Try

    End Sub

    Private Sub OnLineReceived(ByVal sender As UserConnection, ByVal data As String)


        Dim anewrequest As New SQL_Bridge
        anewrequest.data = data
        anewrequest.ProcessData()
        '------------------------------------
        'Return Data to the Client
        '------------------------------------
        ReplyToSender(anewrequest.data, sender, 256)
    End Sub

    Private Sub ReplyToSender(ByVal strMessage As String, ByVal sender As UserConnection, ByVal msglength As Integer)
        sender.SendData(LSet(strMessage, msglength), msglength)
    End Sub

    Private Sub SendToClients(ByVal strMessage As String, ByVal sender As UserConnection)
        Dim enumer As IDictionaryEnumerator = clients.GetEnumerator()
        Dim e As DictionaryEntry
        Dim conn As UserConnection

        While enumer.MoveNext()
            e = enumer.Current
            conn = CType(e.Value, UserConnection)

            If Not conn.Name = sender.Name Then
                conn.SendData(LSet(strMessage, 256), 256)
            End If
        End While
    End Sub

    Private Sub ListUsers(ByVal sender As UserConnection)
        Dim enumer As IDictionaryEnumerator = clients.GetEnumerator()
        Dim e As DictionaryEntry
        Dim conn As UserConnection
        Dim msg As String = "LISTUSERS"

        While enumer.MoveNext()
            e = enumer.Current
            conn = CType(e.Value, UserConnection)

            msg = msg & "|" & conn.Name
        End While

        ReplyToSender(msg, sender, 256)
    End Sub

    Private Sub Broadcast(ByVal strMessage As String)
        Dim enumer As IDictionaryEnumerator = clients.GetEnumerator()
        Dim e As DictionaryEntry
        Dim conn As UserConnection

        While enumer.MoveNext()
            e = enumer.Current
            conn = CType(e.Value, UserConnection)

            conn.SendData(LSet(strMessage, 256), 256)
        End While
    End Sub


    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick

    End Sub
End Class
