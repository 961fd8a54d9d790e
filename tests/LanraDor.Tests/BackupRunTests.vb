Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

' Runs the built LanraDor.exe under Mono as its users do, one run at a time, since every run
' writes the day's log beside the exe.
Public Class BackupRunTests
    ''' <summary>
    ''' Runs the built program under Mono in a fresh work folder holding a generated settings file,
    ''' with a local SMTP server as a child process, and checks the zips, log lines, mail and exit
    ''' code it leaves behind. Each test seeds files if needed, starts the SMTP server on a free
    ''' port, calls Run, then calls Received to stop the server and collect what it printed. LogPath
    ''' is shared by every test and named by the current day, so Run deletes it first and each test
    ''' reads only its own run's lines.
    ''' </summary>
    Private ReadOnly LogPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BackupLog" & Now.ToString("yyMMdd") & ".txt")
    ''' <summary>
    ''' A GUID-named folder under the temp path; xUnit builds a new instance per test, so every test
    ''' gets its own work folder.
    ''' </summary>
    Private ReadOnly Work As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private Output As String

    Public Sub New()
        ' Only temp and live are created, so a settings value of .\missing points at a folder that
        ' does not exist.
        Directory.CreateDirectory(Path.Combine(Work, "temp"))
        Directory.CreateDirectory(Path.Combine(Work, "live"))
    End Sub

    Private Function Run(ByVal live As String, ByVal port As Integer, ByVal password As String) As Integer
        ' Two databases on two servers, so a full run yields two zips; an empty password argument
        ' is the setting the first test expects to suppress mail.
        File.WriteAllText(Path.Combine(Work, "BackupSettings.xml"), "<backupsettings><tempbackupdir>.\temp</tempbackupdir><livebackupdir>" & live & "</livebackupdir>" &
            "<deletebackupsafterdays>7</deletebackupsafterdays><emailserver>127.0.0.1</emailserver><emailport>" & port & "</emailport>" &
            "<emailfrom>backup@example.com</emailfrom><emailto>admin@example.com</emailto><emailuser>backup</emailuser>" &
            "<emailpassword>" & password & "</emailpassword><emailssl>false</emailssl>" &
            "<db><server>sql1</server><user>sa</user><name>Sales</name><password>pw</password></db>" &
            "<db><server>sql2</server><user>sa</user><name>Stock</name><password>pw</password></db></backupsettings>")
        ' Without this, Single() and the three-line count below would also see lines left by
        ' earlier runs that day.
        File.Delete(LogPath)
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LanraDor.exe") & """")
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.WorkingDirectory = Work
        ' MONO_IOMAP lets the backslash paths in the settings, such as .\temp, resolve on a Unix
        ' file system.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(start)
            Assert.True(p.WaitForExit(60000), "the program did not end by itself")
            ' Kept so a test can check what the program printed to the console.
            Output = p.StandardOutput.ReadToEnd()
            Return p.ExitCode
        End Using
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 makes the OS pick a free port; stopping the listener frees it again, so nothing
        ' answers there unless StartSmtp is given it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ' Debian's aiosmtpd, a real SMTP server that prints each message it receives.
    Private Shared Function StartSmtp(ByVal port As Integer) As Process
        ' -u keeps Python's output unbuffered, so each printed message reaches the redirected
        ' pipe.
        Dim start As New ProcessStartInfo("/usr/bin/python3", "-u -m aiosmtpd -n -l 127.0.0.1:" & port)
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        StartSmtp = Process.Start(start)
        ' Polls up to 100 times with 100 ms sleeps, about 10 seconds, until a connection succeeds;
        ' if none does, the process is returned anyway.
        For i As Integer = 1 To 100
            Try
                Using probe As New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
    End Function

    Private Shared Function Received(ByVal smtp As Process) As String
        ' Killing first ends the stream, so ReadToEnd returns everything printed: every received
        ' message, or "" when none came.
        smtp.Kill()
        Received = smtp.StandardOutput.ReadToEnd()
        smtp.Dispose()
    End Function

    <Fact>
    Public Sub BackupZipsEachDatabaseClearsTempAndOldZipsAndSkipsMailWithAnEmptySetting()
        File.WriteAllText(Path.Combine(Work, "temp", "earlier.bak"), "")
        For Each name As String In {"old.zip", "recent.zip", "old.txt"}
            File.WriteAllText(Path.Combine(Work, "live", name), "")
        Next
        ' Both files are 30 days old, past the 7-day setting; only old.zip should be removed, so
        ' the four remaining files are old.txt, recent.zip and the two new zips.
        File.SetLastWriteTime(Path.Combine(Work, "live", "old.zip"), Now.AddDays(-30))
        File.SetLastWriteTime(Path.Combine(Work, "live", "old.txt"), Now.AddDays(-30))
        Dim port As Integer = FreePort()
        Dim smtp As Process = StartSmtp(port)

        Assert.Equal(0, Run(".\live", port, ""))

        Assert.Equal("", Received(smtp))
        Assert.Empty(Directory.GetFiles(Path.Combine(Work, "temp")))
        Dim files As String() = Directory.GetFiles(Path.Combine(Work, "live")).Select(AddressOf Path.GetFileName).ToArray()
        Assert.Equal(4, files.Length)
        Assert.Contains("old.txt", files)
        Assert.Contains("recent.zip", files)
        For Each db As String() In {New String() {"Sales", "sql1"}, New String() {"Stock", "sql2"}}
            Dim zipName As String = files.Single(Function(f) f.StartsWith(db(0) & "-"))
            ' Date and time parts are unpadded, so a name reads like Sales-M-D-YYYY-h-m-s.zip with
            ' one or two digits per time field.
            Assert.Matches("^" & db(0) & "-" & Today.Month & "-" & Today.Day & "-" & Today.Year & "-\d{1,2}-\d{1,2}-\d{1,2}\.zip$", zipName)
            Using zip As ZipArchive = ZipFile.OpenRead(Path.Combine(Work, "live", zipName))
                Dim entry As ZipArchiveEntry = zip.Entries.Single()
                ' The single entry is the .bak of the same base name, whose text names the
                ' database and its server.
                Assert.Equal(zipName.Replace(".zip", ".bak"), entry.FullName)
                Using reader As New StreamReader(entry.Open())
                    Dim content As String = reader.ReadToEnd()
                    Assert.Contains(db(0), content)
                    Assert.Contains(db(1), content)
                End Using
            End Using
        Next
        ' Each log line puts a tab before the message.
        Assert.EndsWith(vbTab & "NC Backup Completed!", File.ReadAllLines(LogPath).Last())
    End Sub

    <Fact>
    Public Sub CompletedRunMailsTheResult()
        Dim port As Integer = FreePort()
        Dim smtp As Process = StartSmtp(port)

        Assert.Equal(0, Run(".\live", port, "secret"))

        Dim mail As String = Received(smtp)
        Assert.Contains("Subject: NC Backup Completed!", mail)
        Assert.Contains(vbLf & "From: backup@example.com" & vbLf, mail)
        Assert.Matches(vbLf & "To: .*<admin@example.com>" & vbLf, mail)
    End Sub

    <Fact>
    Public Sub FailedBackupIsLoggedAndMailed()
        Dim port As Integer = FreePort()
        Dim smtp As Process = StartSmtp(port)

        Run(".\missing", port, "secret")

        Dim mail As String = Received(smtp)
        Assert.Empty(Directory.GetFiles(Work, "*.zip", SearchOption.AllDirectories))
        ' A failed run logs exactly one line, the error, and no completion line.
        Dim logLine As String = File.ReadAllLines(LogPath).Single()
        Dim message As String = logLine.Substring(logLine.IndexOf("NC Backup Error: ") + "NC Backup Error: ".Length)
        Assert.Contains("missing", message)
        Assert.Contains("Subject: NC Backup Error" & vbLf, mail)
        ' The mail body must carry the logged message verbatim on its own line after the blank
        ' line that ends the headers.
        Assert.Contains(vbLf & vbLf & message & vbLf, mail)
    End Sub

    <Fact>
    Public Sub UnreachableMailServerIsLoggedAsSendEmailError()
        Run(".\live", FreePort(), "secret")

        Dim log As String() = File.ReadAllLines(LogPath)
        ' Lines after the first each record a failed attempt to send mail; the first line is not
        ' checked.
        Assert.Equal(3, log.Length)
        Assert.All(log.Skip(1), Sub(line) Assert.Contains(vbTab & "NC Backup Error: SendEmail:", line))
        ' The send failure goes only to the log, not to standard output.
        Assert.DoesNotContain("SendEmail", Output)
    End Sub
End Class
