' Stand-in for the Windows COM class CDO.Message, which is not on this machine. CreateObject finds
' it by its ProgId when CDO.dll lies beside WindowsService1.exe. It holds only the members that
' Service1.vb calls, and Send hands the message to System.Net.Mail's SmtpClient.
Imports System.Collections.Generic
Imports System.Net.Mail
Imports System.Runtime.InteropServices

<ProgId("CDO.Message")> _
Public Class Message

    Public Property From As String
    Public Property [To] As String
    Public Property Subject As String
    Public Property Textbody As String
    Public ReadOnly Property Configuration As New Configuration()

    ' Sends over the network to the smtpserver and smtpserverport fields as last updated.
    Public Sub Send()
        Dim settings As Dictionary(Of String, Object) = Configuration.Fields.Updated
        Using client As New SmtpClient(settings(Fields.Schema & "smtpserver"), settings(Fields.Schema & "smtpserverport"))
            client.Send(New MailMessage(From, [To], Subject, Textbody))
        End Using
    End Sub

End Class

Public Class Configuration
    Public ReadOnly Property Fields As New Fields()
End Class

Public Class Fields

    Public Const Schema As String = "http://schemas.microsoft.com/cdo/configuration/"

    Private ReadOnly pending As New Dictionary(Of String, Object)
    Friend ReadOnly Updated As New Dictionary(Of String, Object)

    ' A value set here reaches the message only after Update.
    Public WriteOnly Property Item(ByVal name As String) As Object
        Set(ByVal value As Object)
            pending(name) = value
        End Set
    End Property

    Public Sub Update()
        For Each field As KeyValuePair(Of String, Object) In pending
            Updated(field.Key) = field.Value
        Next
    End Sub

End Class
