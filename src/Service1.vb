' Runs as a Windows service that regularly checks whether seven named processes are running on the
' local machine and e-mails an alert for each one that is not. OnStart reads config.xml beside the
' executable, takes the startup/Interval Period attribute as the timer period in milliseconds and
' enables timer1. timer1 is the only state the methods share. Each Elapsed tick rereads
' config.xml, so recipients, sender, server and process names can change without a restart. It
' then checks Process1 through Process7 in order and sends one CDO message per missing process,
' while OnStop only disables timer1.
Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.ServiceProcess
Imports System.Diagnostics
Imports System.Timers

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base class is disposed even if disposing the designer
        ' container throws.
        Try
            If disposing Then
                ' Guarded because components is Nothing when no designer components were added.
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' Only one service is hosted in this process.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' Run blocks and hands control to the service control manager, which then calls OnStart
        ' and OnStop; it returns only when the service stops.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ServiceName = "IsRunning"
    End Sub

#End Region

    ''' <summary>
    ''' Created during OnStart; WithEvents wires Timer1Elapsed to its Elapsed event once the field
    ''' is assigned. No SynchronizingObject is set, so Elapsed fires on thread-pool threads and a
    ''' slow tick can overlap the next one.
    ''' </summary>
    Private WithEvents timer1 As System.Timers.Timer

    Private Sub InitializeComponents()

        Dim xmlFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config.xml")
        If Not File.Exists(xmlFile) Then
            End
        End If

        Dim xDocument As New XmlDocument()

        ' Initialize values from file.
        Dim interval As String = ""

        xDocument.Load(xmlFile)
        Dim root As XmlNode = xDocument.DocumentElement

        Dim startupNode As XmlNode = root.SelectSingleNode("startup")

        Dim startinterval As XmlNode = startupNode.SelectSingleNode("Interval")
        interval = startinterval.Attributes.GetNamedItem("Period").Value

        timer1 = New System.Timers.Timer()
        timer1.Interval = interval
        timer1.Enabled = True

    End Sub

    ''' <summary>
    ''' All startup configuration is read here. Period is converted implicitly from string to
    ''' Double, so a non-numeric value throws, and a missing config.xml ends the process through End
    ''' before the timer starts.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args As String())
        InitializeComponents()
    End Sub

    ''' <summary>
    ''' Runs on every timer tick and does the whole check-and-alert cycle with freshly loaded
    ''' settings. System.Timers.Timer suppresses exceptions thrown from this handler, so a missing
    ''' element or failed send silently aborts the rest of the current tick and the next tick starts
    ''' over.
    ''' </summary>
    Private Sub Timer1Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timer1.Elapsed

        Dim xmlFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config.xml")
        ' End here terminates the whole service process, not just this tick.
        If Not File.Exists(xmlFile) Then
            End
        End If


        ' Used only in the alert subject and body, to name the machine on which the process is
        ' missing.
        Dim computername As String = Environment.GetEnvironmentVariable("COMPUTERNAME")
        Dim xDocument As New XmlDocument()

        ' Initialize values from file.
        Dim to1 As String = ""
        Dim from1 As String = ""
        Dim server1 As String = ""
        Dim interval1 As String = ""
        Dim process1 As String = ""
        Dim process2 As String = ""
        Dim process3 As String = ""
        Dim process4 As String = ""
        Dim process5 As String = ""
        Dim process6 As String = ""
        Dim process7 As String = ""


        ' Reloaded on every tick so edits to config.xml take effect without restarting the
        ' service.
        xDocument.Load(xmlFile)
        Dim root As XmlNode = xDocument.DocumentElement

        Dim startupNode As XmlNode = root.SelectSingleNode("startup")
        ' Every SmtpTo element contributes one recipient and must carry an Address attribute.
        Dim list As XmlNodeList = startupNode.SelectNodes("SmtpTo")
        For Each nodeSmtpTo As XmlNode In list
            ' Each address is prefixed with a comma; for example a@x and b@y build ",a@x,b@y".
            to1 += "," & nodeSmtpTo.Attributes.GetNamedItem("Address").Value
        Next
        ' Drops the leading comma, giving "a@x,b@y" as a comma-separated list. With no SmtpTo
        ' elements to1 is empty and Substring(1) throws ArgumentOutOfRangeException, ending the
        ' tick before any process is checked.
        to1 = to1.Substring(1)

        Dim nodeSmtpFrom As XmlNode = startupNode.SelectSingleNode("SmtpFrom")
        from1 = nodeSmtpFrom.Attributes.GetNamedItem("Address").Value

        Dim interval As XmlNode = startupNode.SelectSingleNode("Interval")
        interval1 = interval.Attributes.GetNamedItem("Period").Value

        Dim smtp As XmlNode = startupNode.SelectSingleNode("Smtp")
        ' Host name for the SMTP connection configured on each alert message below.
        server1 = smtp.Attributes.GetNamedItem("Server").Value

        ' Process1 through Process7 must all exist with a Name attribute; a missing element makes
        ' the next line throw NullReferenceException, and the later processes are not checked on
        ' that tick.
        Dim Process01 As XmlNode = startupNode.SelectSingleNode("Process1")
        process1 = Process01.Attributes.GetNamedItem("Name").Value

        ' GetProcessesByName matches the name, without its .exe extension, against local
        ' processes, and an empty array means none is running. An alert goes out on every tick for
        ' as long as the process stays down.
        If Not (Process.GetProcessesByName(process1).Length > 0) Then
            Dim objCDOMailMessage As Object
            ' CDO.Message is a COM object created by late binding, so its members are resolved at
            ' run time and an unregistered CDO fails here.
            objCDOMailMessage = CreateObject("CDO.Message")
            objCDOMailMessage.From = from1
            objCDOMailMessage.To = to1
            objCDOMailMessage.Subject = process1 & " Process Down on " & computername
            objCDOMailMessage.Textbody = process1 & " Process Down on " & computername
            ' A sendusing value of 2 makes CDO send through a network SMTP server instead of a
            ' local pickup directory.
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/sendusing") = 2
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserver") = server1
            ' Port 25 is fixed in code and not read from config.xml.
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = 25
            ' Update commits the field changes so that Send uses them.
            objCDOMailMessage.Configuration.Fields.Update()
            ' A failed Send throws, so the remaining process checks in this tick are skipped.
            objCDOMailMessage.Send()
        End If

        ' Same read, check and alert as for Process1, applied to the second configured name.
        Dim Process02 As XmlNode = startupNode.SelectSingleNode("Process2")
        process2 = Process02.Attributes.GetNamedItem("Name").Value

        If Not (Process.GetProcessesByName(process2).Length > 0) Then
            Dim objCDOMailMessage As Object
            objCDOMailMessage = CreateObject("CDO.Message")
            objCDOMailMessage.From = from1
            objCDOMailMessage.To = to1
            objCDOMailMessage.Subject = process2 & " Process Down on " & computername
            objCDOMailMessage.Textbody = process2 & " Process Down on " & computername
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/sendusing") = 2
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserver") = server1
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = 25
            objCDOMailMessage.Configuration.Fields.Update()
            objCDOMailMessage.Send()
        End If

        Dim Process03 As XmlNode = startupNode.SelectSingleNode("Process3")
        process3 = Process03.Attributes.GetNamedItem("Name").Value

        If Not (Process.GetProcessesByName(process3).Length > 0) Then
            Dim objCDOMailMessage As Object
            objCDOMailMessage = CreateObject("CDO.Message")
            objCDOMailMessage.From = from1
            objCDOMailMessage.To = to1
            objCDOMailMessage.Subject = process3 & " Process Down on " & computername
            objCDOMailMessage.Textbody = process3 & " Process Down on " & computername
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/sendusing") = 2
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserver") = server1
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = 25
            objCDOMailMessage.Configuration.Fields.Update()
            objCDOMailMessage.Send()
        End If

        Dim Process04 As XmlNode = startupNode.SelectSingleNode("Process4")
        process4 = Process04.Attributes.GetNamedItem("Name").Value
        If Not (Process.GetProcessesByName(process4).Length > 0) Then
            Dim objCDOMailMessage As Object
            objCDOMailMessage = CreateObject("CDO.Message")
            objCDOMailMessage.From = from1
            objCDOMailMessage.To = to1
            objCDOMailMessage.Subject = process4 & " Process Down on " & computername
            objCDOMailMessage.Textbody = process4 & " Process Down on " & computername
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/sendusing") = 2
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserver") = server1
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = 25
            objCDOMailMessage.Configuration.Fields.Update()
            objCDOMailMessage.Send()
        End If

        Dim Process05 As XmlNode = startupNode.SelectSingleNode("Process5")
        process5 = Process05.Attributes.GetNamedItem("Name").Value
        If Not (Process.GetProcessesByName(process5).Length > 0) Then
            Dim objCDOMailMessage As Object
            objCDOMailMessage = CreateObject("CDO.Message")
            objCDOMailMessage.From = from1
            objCDOMailMessage.To = to1
            objCDOMailMessage.Subject = process5 & " Process Down on " & computername
            objCDOMailMessage.Textbody = process5 & " Process Down on " & computername
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/sendusing") = 2
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserver") = server1
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = 25
            objCDOMailMessage.Configuration.Fields.Update()
            objCDOMailMessage.Send()
        End If

        Dim Process06 As XmlNode = startupNode.SelectSingleNode("Process6")
        process6 = Process06.Attributes.GetNamedItem("Name").Value
        If Not (Process.GetProcessesByName(process6).Length > 0) Then
            Dim objCDOMailMessage As Object
            objCDOMailMessage = CreateObject("CDO.Message")
            objCDOMailMessage.From = from1
            objCDOMailMessage.To = to1
            objCDOMailMessage.Subject = process6 & " Process Down on " & computername
            objCDOMailMessage.Textbody = process6 & " Process Down on " & computername
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/sendusing") = 2
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserver") = server1
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = 25
            objCDOMailMessage.Configuration.Fields.Update()
            objCDOMailMessage.Send()
        End If

        Dim Process07 As XmlNode = startupNode.SelectSingleNode("Process7")
        process7 = Process07.Attributes.GetNamedItem("Name").Value
        ' Last of the seven fixed checks; monitoring more processes takes another block like this
        ' one.
        If Not (Process.GetProcessesByName(process7).Length > 0) Then
            Dim objCDOMailMessage As Object
            objCDOMailMessage = CreateObject("CDO.Message")
            objCDOMailMessage.From = from1
            objCDOMailMessage.To = to1
            objCDOMailMessage.Subject = process7 & " Process Down on " & computername
            objCDOMailMessage.Textbody = process7 & " Process Down on " & computername
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/sendusing") = 2
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserver") = server1
            objCDOMailMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = 25
            objCDOMailMessage.Configuration.Fields.Update()
            objCDOMailMessage.Send()
        End If

    End Sub

    Protected Overrides Sub OnStop()
        ' Disabling only stops further ticks; a tick already running on another thread still runs
        ' to completion.
        timer1.Enabled = False
    End Sub

End Class
