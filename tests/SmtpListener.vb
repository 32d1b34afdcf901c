Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

' An SMTP server of the tests' own on 127.0.0.1 port 25, the port that Service1 always sends to.
' Each mail is kept as the text of its session: the envelope commands, the headers and the body.
Public Class SmtpListener
    Implements IDisposable

    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 25)
    Private ReadOnly mails As New List(Of String)
    Private stopped As Boolean

    Public Sub New()
        listener.Start()
        Dim accepting As New Thread(AddressOf Accept)
        accepting.IsBackground = True
        accepting.Start()
    End Sub

    Private Sub Accept()
        Do Until stopped
            Try
                Serve(listener.AcceptTcpClient())
            Catch ex As Exception
            End Try
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim reader As New StreamReader(client.GetStream())
            Dim writer As New StreamWriter(client.GetStream())
            writer.AutoFlush = True
            writer.NewLine = vbCrLf
            writer.WriteLine("220 localhost")
            Dim mail As String = ""
            Dim line As String = reader.ReadLine()
            Do Until line Is Nothing
                mail &= line & vbLf
                If line = "DATA" Then
                    writer.WriteLine("354 end with .")
                    Do Until line Is Nothing OrElse line = "."
                        line = reader.ReadLine()
                        mail &= line & vbLf
                    Loop
                    SyncLock mails
                        mails.Add(mail)
                    End SyncLock
                End If
                writer.WriteLine(If(line = "QUIT", "221 bye", "250 ok"))
                line = reader.ReadLine()
            Loop
        End Using
    End Sub

    ' The mails received so far, after waiting up to 20 seconds for at least count of them.
    Public Function Received(ByVal count As Integer) As List(Of String)
        For i As Integer = 1 To 200
            If mails.Count >= count Then Exit For
            Thread.Sleep(100)
        Next
        SyncLock mails
            Return New List(Of String)(mails)
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        stopped = True
        listener.Stop()
    End Sub

End Class
