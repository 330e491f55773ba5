' Drives fmMainBak as the program does: settings of the test's own, a new TELROLOR.mdb from
' TELROLOR.sql, the form shown, its timer ticking while the test pumps the window's messages, and
' transactions sent to its import port.
Public Class fmMainBakTests
    Implements IDisposable

    ''' <summary>
    ''' Shared, so the count carries over from one test's instance to the next; Start adds one
    ''' before each form, so the first form listens on 9201 and the second on 9202.
    ''' </summary>
    Private Shared miPort As Integer = 9200
    ''' <summary>
    ''' Each instance gets its own folder: the settings put Upload and Uploaded under it, and
    ''' StartFtp makes ftp there as the server's root.
    ''' </summary>
    Private ReadOnly msDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly msLog As String = Path.ChangeExtension(Application.ExecutablePath, ".log")
    ''' <summary>
    ''' Taken once, when the instance is made; the OPDate values and file names that the tests
    ''' expect are built from these two dates.
    ''' </summary>
    Private ReadOnly msToday As String = Format(Now, "yyyyMMdd")
    Private ReadOnly msYesterday As String = Format(Now.AddDays(-1), "yyyyMMdd")
    ''' <summary>
    ''' Opens the same file as the form, because CClientHandle builds App.Path &amp; "\TELROLOR.mdb"
    ''' and FitsConnection turns the backslash into the directory separator.
    ''' </summary>
    Private ReadOnly mDb As FitsConnection
    Private mForm As fmMainBak
    Private mFtp As Process

    Public Sub New()
        Dim sDb As String = App.Path & "/TELROLOR.mdb"
        ' The empty file gives each test a fresh database, and it must exist because
        ' FitsConnection opens with FailIfMissing=True.
        File.WriteAllBytes(sDb, {})
        mDb = New FitsConnection("Data Source=" & sDb)
        mDb.Execute(File.ReadAllText(App.Path & "/TELROLOR.sql"), 0)
        ' The log is only appended to, so deleting it leaves only this test's lines; File.Delete
        ' does nothing when the file is missing.
        File.Delete(msLog)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The FTP server is killed so that the next test's StartFtp can listen on 2122 again.
        If mFtp IsNot Nothing Then mFtp.Kill()
        If mForm IsNot Nothing Then mForm.Dispose()
    End Sub

    ''' <summary>
    ''' getIni reads the file afresh on each call, so rewriting it while the form runs changes the
    ''' upload time. FTPHost, FTPUser and FTPPassword match the server that StartFtp runs, and any
    ''' other password fails its login.
    ''' </summary>
    Private Sub Settings(ByVal psUploadTime As String, ByVal psFTPPassword As String)
        File.WriteAllLines(Path.ChangeExtension(Application.ExecutablePath, ".ini"), {"UploadTime=" & psUploadTime,
            "FTPHost=127.0.0.1:2122", "FTPUser=lannolio", "FTPPassword=" & psFTPPassword, "UploadDir=.",
            "FilePath=" & msDir & "/Upload", "LogPath=" & msDir & "/Uploaded", "Port=" & miPort})
    End Sub

    ' Each form listens on a port of its own: the jobs of earlier tests' forms go on listening.
    Private Sub Start(Optional ByVal psFTPPassword As String = "pw")
        miPort += 1
        ' UploadTime is left empty; ScheduledUpload writes the current minute later, when it wants
        ' the upload to run.
        Settings("", psFTPPassword)
        mForm = New fmMainBak()
        mForm.Show()
        ' Listening's probe connection is accepted too; Serve reads Nothing when the probe closes
        ' and then ends.
        Pump(Function() Listening(miPort))
    End Sub

    Private Sub StartFtp()
        Directory.CreateDirectory(msDir & "/ftp")
        mFtp = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 2122 -w -u lannolio -P pw -d " & msDir & "/ftp") With {.UseShellExecute = False})
        Pump(Function() Listening(2122))
    End Sub

    ''' <summary>
    ''' Only a refused connection counts as not listening; any other exception reaches the caller.
    ''' </summary>
    Private Shared Function Listening(ByVal piPort As Integer) As Boolean
        Try
            Call New Net.Sockets.TcpClient("127.0.0.1", piPort).Close()
            Return True
        Catch ex As Net.Sockets.SocketException
            Return False
        End Try
    End Function

    ' Lets the window's timer tick until pbDone holds or piSeconds pass.
    Private Shared Sub Pump(ByVal pbDone As Func(Of Boolean), Optional ByVal piSeconds As Integer = 5)
        Dim dEnd As Date = Now.AddSeconds(piSeconds)
        ' pbDone is checked first, so a condition that already holds returns without pumping; a
        ' timeout just returns and leaves the caller's assert to fail.
        While Not pbDone() AndAlso Now < dEnd
            ' The form was made on this thread, so its Windows Forms timer ticks only while these
            ' messages are processed.
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
    End Sub

    ' Sends the lines on one connection; the replies read, none where the connection is not served.
    Private Function Send(ByVal ParamArray psLines() As String) As List(Of String)
        ' Send is the implicit return variable, so on any exception the replies read so far are
        ' returned; a refused connection gives an empty list.
        Send = New List(Of String)
        Try
            ' With ReceiveTimeout at 2000, a line that gets no answer throws after two seconds
            ' instead of hanging the test.
            Using oClient As New Net.Sockets.TcpClient("127.0.0.1", miPort) With {.ReceiveTimeout = 2000}
                Dim oWriter As New StreamWriter(oClient.GetStream()) With {.AutoFlush = True}
                Dim oReader As New StreamReader(oClient.GetStream())
                For Each sLine As String In psLines
                    oWriter.WriteLine(sLine)
                    Send.Add(oReader.ReadLine())
                Next
            End Using
        Catch ex As Exception
        End Try
    End Function

    Private Shared Function Line(ByVal psMerchantID As String, ByVal psTxnNo As String) As String
        ' The line has twelve fields, as Serve requires. Line("M1", "T1") gives MerchantID M1,
        ' TradeDate 20261214, TradeTime 101010, StoreID S1, POSID P1, TradeType 01, TxnNo T1,
        ' RTxnNO RT1, TradeAmt -125, DebitAmt 100, RedeemAmt 25 and Remark note.
        Return psMerchantID & ",20261214,101010,S1,P1,01," & psTxnNo & ",R" & psTxnNo & ",-125,100,25,note"
    End Function

    Private Shared Function Record(ByVal psMerchantID As String, ByVal psOPDate As String, ByVal psTxnNo As String) As String
        ' The expected record has a fixed width of 1+20+8+14+20+32+32+3+60+60+30+68 = 348
        ' characters, the same length as the header and trailer. psOPDate follows the padded name,
        ' which lets Resend check which date older rows are written under.
        Return "I" & "TELROLOR".PadRight(20) & psOPDate & "20261214101010" & psMerchantID.PadRight(20) & "S1".PadRight(32) &
            "P1".PadRight(32) & "201" & psTxnNo.PadRight(60) & ("R" & psTxnNo).PadRight(60) & "000001250000000100000000002500" & Space(68)
    End Function

    ' The column v of each row that psSQL selects.
    Private Function Query(ByVal psSQL As String) As List(Of String)
        Dim oRs As FitsRS = mDb.Execute(psSQL, 0)
        Query = New List(Of String)
        While Not oRs.EOF
            ' & "" turns a DBNull into an empty string.
            Query.Add(oRs("v") & "")
            oRs.MoveNext()
        End While
    End Function

    Private Function Sent() As List(Of String)
        ' Rows come in insertion order (rno), and an unset flag or file shows as empty, so an
        ' unsent row reads like "T2,,".
        Return Query("select TxnNo || ',' || ifnull(SendFlag, '') || ',' || ifnull(SendFile, '') as v from txndata order by rno")
    End Function

    Private Function FileName(ByVal psMerchantID As String) As String
        ' The name carries today's date, even for the rows of earlier days that the file holds.
        Return "telrolor_o2o_trx_" & psMerchantID & "_" & msToday & "_S.txt"
    End Function

    <Fact>
    Public Sub Start_LoadsWithItsSettings_MakesFoldersAndLogsRunning()
        Start()
        Assert.Equal(App.Title & " " & App.Version & " " & App.UpdateDate, mForm.Text)
        Assert.True(Directory.Exists(msDir & "/Upload") AndAlso Directory.Exists(msDir & "/Uploaded"))
        Assert.True(Listening(miPort))
        Pump(Function() File.Exists(msLog))
        ' WriteLog puts "yyyy/MM/dd HH:mm:ss " in front, which is 20 characters, and Trim drops
        ' the closing vbCrLf, so this holds only while the log has that one line.
        Assert.Equal("程式運作中...", File.ReadAllText(msLog).Trim().Substring(20))
    End Sub

    <Fact>
    Public Sub Import_StoresGoodLines_CountsThem_AndAnswersABadLineWithTheReason()
        Start()
        ' The third line has three fields, so Serve answers it with the CommException text instead
        ' of OK.
        Dim oReplies As List(Of String) = Send(Line("M1", "T1"), Line("M2", "T2"), "M1,20261214,101010")
        Assert.Equal({"OK", "OK"}, oReplies.Take(2))
        Assert.NotEqual("OK", oReplies(2))
        ' OPDate is today's date, which Serve inserts after MerchantID; the trailing comma is the
        ' empty SendFlag.
        Assert.Equal({"M1," & msToday & ",20261214,101010,S1,P1,01,T1,RT1,-125,100,25,note,", "M2," & msToday & ",20261214,101010,S1,P1,01,T2,RT2,-125,100,25,note,"},
            Query("select MerchantID || ',' || OPDate || ',' || TradeDate || ',' || TradeTime || ',' || StoreID || ',' || POSID || ',' || TradeType || ',' || TxnNo || ',' || RTxnNO || ',' || TradeAmt || ',' || DebitAmt || ',' || RedeemAmt || ',' || Remark || ',' || ifnull(SendFlag, '') as v from txndata order by rno"))
        Pump(Function() mForm.txtCount.Text = "2" AndAlso File.ReadAllText(msLog).Contains(oReplies(2)))
        Assert.Equal("2", mForm.txtCount.Text)
        Assert.Contains(oReplies(2), File.ReadAllText(msLog))
    End Sub

    <Fact>
    Public Sub PauseAndStart_StopAndResumeTheImport()
        Start()
        mForm.cmdExec.PerformClick()
        Assert.Equal("啟動", mForm.cmdExec.Text)
        Assert.True(mForm.cmdResend.Visible)
        ' DoJob checks mbStopJob every 100 to 200 ms, so half a second lets it stop the listener,
        ' and the connection below is then refused.
        Threading.Thread.Sleep(500)
        Assert.Empty(Send(Line("M1", "T1")))
        mForm.cmdExec.PerformClick()
        Assert.Equal("暫停", mForm.cmdExec.Text)
        Assert.False(mForm.cmdResend.Visible)
        ' The listener starts again on DoJob's next turn, and waiting for it keeps Send from
        ' meeting a refused port.
        Pump(Function() Listening(miPort))
        Assert.Equal({"OK"}, Send(Line("M1", "T2")))
        Assert.Equal({"T2,,"}, Sent())
    End Sub

    <Fact>
    Public Sub ScheduledUpload_SendsYesterdaysRowsPerMerchant_AndMovesTheFiles()
        StartFtp()
        Start()
        Send(Line("M1", "T1"), Line("M1", "T2"), Line("M2", "T3"), Line("M1", "T4"), Line("", "T5"))
        ' All rows but T4 become yesterday's; T4 stays today's and must be left out.
        mDb.Execute("update txndata set OPDate = ? where TxnNo <> 'T4'", 0, msYesterday)
        ' Past second 55, the minute written below could end before the upload runs, so the test
        ' first waits into the next minute.
        If Now.Second > 55 Then Threading.Thread.Sleep(5000)
        Settings(Format(Now, "HH:mm"), "pw")
        Pump(Function() Directory.GetFiles(msDir & "/Uploaded").Length = 2, 80)
        Dim sLines() As String = File.ReadAllLines(msDir & "/ftp/" & FileName("M1"))
        ' The file holds the header, T1, T2 and the trailer; T4 is today's and stays out.
        Assert.Equal(4, sLines.Length)
        Assert.Matches("^H" & msToday & "\d{4} {335}$", sLines(0))
        Assert.Equal(Record("M1", msYesterday, "T1"), sLines(1))
        Assert.Equal(Record("M1", msYesterday, "T2"), sLines(2))
        ' The trailer holds the record count, 2 here, padded to 348 characters.
        Assert.Equal("T00000002" & Space(339), sLines(3))
        Assert.Equal(Record("M2", msYesterday, "T3"), File.ReadAllLines(msDir & "/ftp/" & FileName("M2"))(1))
        Assert.Equal({FileName("M1"), FileName("M2")}, Directory.GetFiles(msDir & "/Uploaded").Select(AddressOf Path.GetFileName).OrderBy(Function(s) s))
        Assert.Empty(Directory.GetFiles(msDir & "/Upload"))
        Assert.Equal({"T1,SEND," & FileName("M1"), "T2,SEND," & FileName("M1"), "T3,SEND," & FileName("M2"), "T4,,", "T5,,"}, Sent())
    End Sub

    ' A file of the same name already moved to LogPath earlier today is replaced, not left stuck.
    ' A merchant's file cut short by an error (an amount beyond Int32) is not uploaded.
    <Fact>
    Public Sub Resend_SendsEveryUnsentRowUpToYesterday_UnderYesterdaysDate()
        StartFtp()
        Start()
        ' This line's TradeAmt of 3000000000 is over Int32.MaxValue, 2147483647.
        Send(Line("M3", "T6"), Line("M3", "T7"), Line("M3", "T8"), Line("M4", "T9"), "M4,20261214,101010,S1,P1,01,T10,,3000000000,0,0,")
        mDb.Execute("update txndata set OPDate = ? where TxnNo = 'T6'", 0, Format(Now.AddDays(-3), "yyyyMMdd"))
        ' T6 is three days old, T7, T9 and T10 are two days old, and T8 is today's.
        mDb.Execute("update txndata set OPDate = ? where TxnNo in ('T7', 'T9', 'T10')", 0, Format(Now.AddDays(-2), "yyyyMMdd"))
        File.WriteAllText(msDir & "/Uploaded/" & FileName("M3"), "morning")
        ' cmdResend shows only while the import is paused. The asserts come right after the click
        ' with no pumping, so the resend finishes inside the click.
        mForm.cmdExec.PerformClick()
        mForm.cmdResend.PerformClick()
        Dim sLines() As String = File.ReadAllLines(msDir & "/Uploaded/" & FileName("M3"))
        ' Skip(1) passes over the header, whose time is not fixed. T6 and T7 both carry
        ' yesterday's date, and T8, which is today's, is left out.
        Assert.Equal({Record("M3", msYesterday, "T6"), Record("M3", msYesterday, "T7"), "T00000002" & Space(339)}, sLines.Skip(1))
        Assert.Equal(sLines, File.ReadAllLines(msDir & "/ftp/" & FileName("M3")))
        Assert.Equal({FileName("M3")}, Directory.GetFiles(msDir & "/ftp").Select(AddressOf Path.GetFileName))
        Assert.Empty(Directory.GetFiles(msDir & "/Upload"))
        ' T9 and T10 are marked PACK with no file, while the uploaded rows are marked SEND.
        Assert.Equal({"T6,SEND," & FileName("M3"), "T7,SEND," & FileName("M3"), "T8,,", "T9,PACK,", "T10,PACK,"}, Sent())
        ' The message form's first control is its label, and this looks for the label reporting
        ' that the resend is done.
        Assert.Contains(Application.OpenForms.Cast(Of Form), Function(f) f.Controls.Count > 0 AndAlso f.Controls(0).Text = "補傳工作完成")
    End Sub

    <Fact>
    Public Sub FailedUpload_LeavesTheFileForTheNextRun()
        StartFtp()
        ' "refused" differs from the server's password pw, so the FTP login fails.
        Start("refused")
        Send(Line("M1", "T1"))
        mDb.Execute("update txndata set OPDate = ?", 0, msYesterday)
        mForm.cmdExec.PerformClick()
        mForm.cmdResend.PerformClick()
        Assert.Equal({msDir & "/Upload/" & FileName("M1")}, Directory.GetFiles(msDir & "/Upload"))
        Assert.Empty(Directory.GetFiles(msDir & "/Uploaded"))
        Assert.Empty(Directory.GetFiles(msDir & "/ftp"))
    End Sub
End Class
