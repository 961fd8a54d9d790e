' Runs one unattended backup pass from BackupSettings.xml: each database listed there is backed up
' with SQL Server Management Objects (SMO) to a temporary folder, compressed into a zip in a live
' folder, and then old files are pruned from both folders. Settings are read into form fields in
' document order, and each db node triggers its backup as soon as it is read, so folder settings
' must come before the db nodes that use them. Results and errors go to a daily log file and, when
' mail settings are complete, to an SMTP notification.
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO
Imports System.Net
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Smo.Wmi
Imports System.Xml

Public Class Form1
    ''' <summary>
    ''' Mail settings read from the configuration; any left unset stays Nothing, which VB treats as
    ''' equal to String.Empty, so sendMail then sends nothing.
    ''' </summary>
    Private sEmailTo As String
    Private sEmailFrom As String
    Private sEmailServer As String
    Private sEmailUser As String
    Private sEmailPassword As String
    Private sEmailPort As String
    Private sEmailSSL As String

    ''' <summary>
    ''' Connection details of the db node being processed, overwritten by each later db node.
    ''' </summary>
    Private sUser As String
    Private sPassword As String
    Private sDBName As String
    Private sServer As String

    ''' <summary>
    ''' Both folders always end with a backslash after loading, so file names can be appended
    ''' directly.
    ''' </summary>
    Private sTempBackDir As String
    Private sLiveBackDir As String

    ''' <summary>
    ''' Age limit in days for zips in the live folder; stays 0 if the setting is absent.
    ''' </summary>
    Private iDeleteFilesOverXDays As Integer

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim doc As New XmlDocument
            ' With no resolver, external resources referenced by the settings file are not fetched
            ' while loading.
            doc.XmlResolver = Nothing
            doc.Load("BackupSettings.xml")

            For Each node As XmlNode In doc.SelectSingleNode("backupsettings").ChildNodes
                If node.Name = "tempbackupdir" Then
                    sTempBackDir = node.InnerText
                    If Not sTempBackDir.EndsWith("\") Then
                        sTempBackDir = sTempBackDir & "\"
                    End If
                ElseIf node.Name = "livebackupdir" Then
                    sLiveBackDir = node.InnerText
                    If Not sLiveBackDir.EndsWith("\") Then
                        sLiveBackDir = sLiveBackDir & "\"
                    End If
                ElseIf node.Name = "emailserver" Then
                    sEmailServer = node.InnerText
                ElseIf node.Name = "emailfrom" Then
                    sEmailFrom = node.InnerText
                ElseIf node.Name = "emailto" Then
                    sEmailTo = node.InnerText
                ElseIf node.Name = "emailuser" Then
                    sEmailUser = node.InnerText
                ElseIf node.Name = "emailpassword" Then
                    sEmailPassword = node.InnerText
                ElseIf node.Name = "emailport" Then
                    sEmailPort = node.InnerText
                ElseIf node.Name = "emailssl" Then
                    sEmailSSL = node.InnerText
                ElseIf node.Name = "deletebackupsafterdays" Then
                    iDeleteFilesOverXDays = CInt(node.InnerText)
                ElseIf node.Name = "db" Then
                    sServer = node.SelectSingleNode("server").InnerText
                    sUser = node.SelectSingleNode("user").InnerText
                    sDBName = node.SelectSingleNode("name").InnerText
                    sPassword = node.SelectSingleNode("password").InnerText
                    ' Runs immediately, using whatever folders and credentials have been read up
                    ' to this node.
                    BackupDB()
                End If

            Next


            ' Runs only after every db node has been backed up without error; any exception skips
            ' it and jumps to the handler.
            ClearOldBackups()

            WriteToLog("NC Backup Completed!")
            sendMail("NC Backup Completed!", "Backup completed on " & Now.ToString)
        Catch ex As Exception
            WriteToLog("NC Backup Error: " & ex.Message)
            ' Sending the error mail can fail too, so that failure is logged rather than allowed
            ' to escape.
            Try
                sendMail("NC Backup Error", ex.Message)
            Catch mailEx As Exception
                WriteToLog("NC Backup Error: " & mailEx.Message)
            End Try
        Finally
            ' The form only acts as a runner, so it closes after a run whether it succeeded or
            ' failed.
            Me.Close()
        End Try
    End Sub

    Private Sub BackupDB()
        Dim sqlConnection1 As New ServerConnection(sServer, sUser, sPassword)
        Dim server1 As New Server(sqlConnection1)

        Dim bk As New Backup()
        bk.Action = BackupActionType.Database
        bk.Database = sDBName

        ' Date and time parts are not zero padded, so minute 5 appears as "-5-" rather than
        ' "-05-".
        Dim sBakName As String = sDBName & "-" & Today.Month & "-" & Today.Day & "-" & Today.Year & "-" & Now.Hour & "-" & Now.Minute & "-" & Now.Second & ".bak"
        Dim sBakPath As String = sTempBackDir & sBakName
        Dim sZipPath As String = sLiveBackDir & Path.ChangeExtension(sBakName, "zip")
        ' The path is written by the SQL Server instance but read back below by this process, so
        ' both must be able to reach it.
        Dim bdi As New BackupDeviceItem(sBakPath, DeviceType.File)
        bk.Devices.Add(bdi)
        bk.SqlBackup(server1)
        Dim ostream As ZipOutputStream = New ZipOutputStream(File.Create(sZipPath))
        Try
            ostream.SetLevel(ICSharpCode.SharpZipLib.Zip.Compression.Deflater.BEST_COMPRESSION)
            ' A VB array bound of 4096 gives 4097 bytes of copy buffer.
            Dim buffer As Byte() = New Byte(4096) {}
            Dim f As FileStream = File.OpenRead(sBakPath)
            Try
                Dim entry As ZipEntry = New ZipEntry(sBakName)
                entry.DateTime = DateTime.Now
                ' The uncompressed length is set before PutNextEntry so it is recorded in the
                ' entry header.
                entry.Size = f.Length
                ostream.PutNextEntry(entry)

                'Read the raw bits from the file and write them to the zipstream
                ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(f, ostream, buffer)
            Catch ex As Exception
                Throw ex
            Finally
                f.Close()
            End Try

            ' Finish writes the zip's closing directory; Close in the outer Finally then releases
            ' the file.
            ostream.Finish()
        Catch ex As Exception
            Throw ex
        Finally
            ostream.Close()
        End Try

    End Sub

    Private Sub ClearOldBackups()
        ' Zipped copies already exist in the live folder, so every raw .bak in the temporary
        ' folder is removed.
        For Each sFile As String In Directory.GetFiles(sTempBackDir)
            If sFile.EndsWith(".bak") Then
                File.Delete(sFile)
            End If
        Next

        For Each sFile As String In Directory.GetFiles(sLiveBackDir)
            ' The cutoff is midnight today minus the limit; with 7, zips created before midnight
            ' seven days ago are deleted.
            If sFile.EndsWith(".zip") AndAlso File.GetCreationTime(sFile) < Today.AddDays(-iDeleteFilesOverXDays) Then
                File.Delete(sFile)
            End If
        Next

    End Sub
    Private Function sendMail(ByVal mailSubject As String, ByVal mailBody As String, Optional ByVal mailCC As String = "", Optional ByVal mailBCC As String = "", Optional ByVal toName As String = "", Optional ByVal fromName As String = "", Optional ByVal IsHTML As Boolean = False, Optional ByVal sFile As String = "") As Boolean
        ' If any required setting is empty or unset, nothing is sent and the function returns its
        ' default of False.
        If sEmailServer = String.Empty OrElse sEmailFrom = String.Empty OrElse sEmailTo = String.Empty OrElse sEmailUser = String.Empty OrElse sEmailPassword = String.Empty OrElse sEmailPort = String.Empty Then

        Else

            Dim Failures As Integer = 0
            Dim sException As String = String.Empty

            ' Up to five attempts are made; any exception, including a bad port number, counts as
            ' one failure.
            While Failures < 5
                Try
                    Dim mail1 As New Mail.MailMessage

                    If sEmailFrom <> String.Empty Then
                        If fromName <> String.Empty Then
                            mail1.From = New Mail.MailAddress(sEmailFrom, fromName)
                        Else
                            mail1.From = New Mail.MailAddress(sEmailFrom)
                        End If
                    Else
                        mail1.From = New Mail.MailAddress(sEmailUser)
                    End If

                    ' When no display name is given, or it equals the address, the address itself
                    ' is used as the display name.
                    If toName <> String.Empty AndAlso sEmailTo <> toName Then
                        mail1.[To].Add(New Mail.MailAddress(sEmailTo, toName))
                    Else
                        mail1.[To].Add(New Mail.MailAddress(sEmailTo, sEmailTo))
                    End If


                    Dim sCC As String() = mailCC.Split(";"c)
                    ' The last piece after splitting is skipped, so each address must be followed
                    ' by a semicolon: "a@x;b@y;" splits into three pieces and adds two; an empty
                    ' string adds none.
                    For iCC As Integer = 0 To sCC.Length - 2
                        mail1.CC.Add(New Mail.MailAddress(sCC(iCC)))
                    Next

                    Dim sBCC As String() = mailBCC.Split(";"c)
                    For iBCC As Integer = 0 To sBCC.Length - 2
                        mail1.Bcc.Add(New Mail.MailAddress(sBCC(iBCC)))
                    Next

                    mail1.Subject = mailSubject

                    mail1.Body = mailBody

                    mail1.IsBodyHtml = IsHTML

                    Dim SMTP1 As New Mail.SmtpClient(sEmailServer)
                    Dim SMTPCredential As New System.Net.NetworkCredential(sEmailUser, sEmailPassword)
                    SMTP1.UseDefaultCredentials = False

                    SMTP1.Credentials = SMTPCredential

                    ' Only the exact lowercase text "true" turns SSL on.
                    If sEmailSSL = "true" Then
                        SMTP1.EnableSsl = True
                    Else
                        SMTP1.EnableSsl = False
                    End If

                    SMTP1.Port = CInt(sEmailPort)
                    SMTP1.Timeout = 999999


                    If sFile <> String.Empty Then mail1.Attachments.Add(New System.Net.Mail.Attachment(sFile))
                    SMTP1.Send(mail1)
                    sException = String.Empty

                    mail1.Dispose()
                    SMTP1 = Nothing

                    Return True
                Catch ex As Exception
                    sException = ex.Message
                    Failures += 1
                End Try
            End While
            ' Reaching here means all five attempts failed, so the last error message is raised to
            ' the caller.
            If sException <> String.Empty Then Throw New Exception("SendEmail:" & sException)
        End If
    End Function

    Public Sub WriteToLog(ByVal sMsg As String)
        Dim sw As StreamWriter
        Try
            ' One log file per day, named with a yyMMdd stamp, is appended to in the application
            ' folder.
            Dim sPath As String = Application.StartupPath & "\BackupLog" & Format(DateTime.Now, "yyMMdd") & ".txt"
            sw = New StreamWriter(sPath, True)
            sw.WriteLine(CStr(TimeOfDay) + vbTab + sMsg)
        Catch ex As Exception
        Finally
            If Not sw Is Nothing Then
                sw.Close()
            End If
            sw = Nothing
        End Try
    End Sub

End Class
