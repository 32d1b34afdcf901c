Imports System.IO
Imports Xunit

' Runs the built service as its users do: in a folder of its own beside the CDO.Message stand-in,
' hosted by mono-service, and stopped by a kill of the pid in its lock file.
Module ServiceHost

    ' Process names that are not running here.
    Public ReadOnly Absent As String() = {"notepad", "calc", "mspaint", "wordpad", "winword", "excel", "outlook"}

    Function Start(ByVal config As String) As Process
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        For Each name As String In {"WindowsService1.exe", "CDO.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(folder, name))
        Next
        If config IsNot Nothing Then File.WriteAllText(Path.Combine(folder, "config.xml"), config)
        Dim info As New ProcessStartInfo("mono-service", "--no-daemon -d:" & folder & " -l:" & Path.Combine(folder, "IsRunning.lock") & " WindowsService1.exe")
        info.UseShellExecute = False
        info.WorkingDirectory = folder
        info.EnvironmentVariables("COMPUTERNAME") = "testhost"
        Return Process.Start(info)
    End Function

    Sub [Stop](ByVal service As Process)
        Dim info As New ProcessStartInfo("sh", "-c ""kill $(cat IsRunning.lock)""")
        info.UseShellExecute = False
        info.WorkingDirectory = service.StartInfo.WorkingDirectory
        Process.Start(info).WaitForExit()
        Assert.True(service.WaitForExit(10000))
    End Sub

    ' A config.xml with the given Period, SmtpTo addresses and Process1..Process7 names.
    Function Config(ByVal period As Integer, ByVal recipients As String(), ByVal processes As String()) As String
        Dim xml As String = "<config><startup><Interval Period=""" & period & """/>"
        For Each address As String In recipients
            xml &= "<SmtpTo Address=""" & address & """/>"
        Next
        xml &= "<SmtpFrom Address=""isrunning@localhost""/><Smtp Server=""localhost""/>"
        For i As Integer = 0 To 6
            xml &= "<Process" & (i + 1) & " Name=""" & processes(i) & """/>"
        Next
        Return xml & "</startup></config>"
    End Function

End Module
