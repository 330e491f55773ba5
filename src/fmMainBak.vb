' Runs a background job and, once a day at a configured minute, packs pending transaction rows
' from a local Access database into fixed-width text files, one per merchant, and uploads them by
' FTP. Load starts the job thread; the job's Notify messages bump a counter or queue log lines,
' and Timer1 drains that queue, logs an hourly heartbeat and triggers GenTxnFile then SendFile.
' Rows move from an empty sendflag to PACK to SEND. Files are written to FilePath and moved to
' LogPath once uploaded. Option Compare Text makes every string comparison here case-insensitive,
' including the Select Case on job messages.
Option Compare Text
Imports System.IO                   'FileSystem: 檔案存取功能

Partial Public Class fmMainBak
    Private _Handle As Threading.Thread
    ''' <summary>
    ''' The job raises Notify and reads StopJob, which cmdExec toggles.
    ''' </summary>
    Private _Job As New CClientHandle
    Private mFilePath As String = ""
    Private mLogPath As String = ""
    Private mCount As Integer = 0
    ''' <summary>
    ''' Queue of job messages; Timer1 writes at most one per tick, oldest first, so a burst is
    ''' logged over several ticks.
    ''' </summary>
    Private mLogList As New List(Of String)
    ''' <summary>
    ''' Starts at -1, outside the 0–23 hour range, so the first tick always writes the heartbeat.
    ''' </summary>
    Private miHour As Integer = -1

    Public Sub New()
        InitializeComponent()
        AddHandler Load, AddressOf fmMain_Load
    End Sub

    ''' <summary>
    ''' A second instance ends the process before anything starts. The job thread is started before
    ''' the ini paths are read. Any error is passed to ErrorSave and the rest of Load is skipped.
    ''' </summary>
    Private Sub fmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo L1
        If App.PrevInstance Then
            MsgBox(App.Title & "已在執行中", MsgBoxStyle.Exclamation, App.Title)
            End
        End If
        Me.Text = App.Title & " " & App.Version & " " & App.UpdateDate
        AddHandler _Job.Notify, AddressOf NotifyEventHandler
        _Handle = New Threading.Thread(AddressOf _Job.DoJob)
        ' A background thread does not keep the process alive once the form exits.
        _Handle.IsBackground = True
        _Handle.Start()
        mFilePath = getIni("FilePath")
        mLogPath = getIni("LogPath")
        ' CreateDirectory does nothing if the folder already exists.
        Directory.CreateDirectory(mFilePath)
        Directory.CreateDirectory(mLogPath)
L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorSave("fmMain_Load", "")
        Resume L0
        Resume Next
    End Sub

    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        End
    End Sub
    Sub NotifyEventHandler(ByVal psMessage As String)
        On Error GoTo L1
        Select Case psMessage
            Case "AddRecord"
                mCount += 1
                DoEvents()
            Case "Stop"
                frmSure.ShowMsg("暫停轉入街口交易資訊服務", App.Title, False)
            Case "Start"
                frmSure.ShowMsg("開始轉入街口交易資訊服務", App.Title, False)
            Case Else
                ' Any message other than the three keywords is queued for logging instead of being
                ' written here.
                mLogList.Add(psMessage)
        End Select
L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorSave("NotifyEventHandler", "")
        Resume L0
        Resume Next
    End Sub

    Private Sub cmdExec_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdExec.Click
        On Error GoTo L1
        ' While the job is paused, the button offers to resume and the resend button is shown.
        ' Flipping the flag afterwards makes the label describe the next click, not the current
        ' state.
        If _Job.StopJob Then
            cmdExec.Text = "暫停"
            cmdResend.Visible = False
        Else
            cmdExec.Text = "啟動"
            cmdResend.Visible = True
        End If
        _Job.StopJob = Not _Job.StopJob
L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorSave("fmMain_cmdExec_Click", "")
        Resume L0
        Resume Next
    End Sub
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        On Error GoTo L1
        txtCount.Text = mCount
        If mLogList.Count > 0 Then
            Call WriteLog(mLogList(0))
            mLogList.RemoveAt(0)
        End If
        ' Format "HH" gives the 24-hour hour, so the heartbeat is written once for each hour
        ' change.
        Dim iNowHour As Integer = Convert.ToInt32(ValFS(Format(Now, "HH")))
        If iNowHour <> miHour Then
            Call WriteLog("程式運作中...")
            miHour = iNowHour
        End If
        DoEvents()
        ' Read on every tick, so an edited UploadTime applies without a restart. It must match the
        ' "HH:mm" form exactly: "2:00" never equals "02:00".
        Dim sSendTime As String = getIni("UploadTime")
        If FormatFS(Now(), "HH:mm") = sSendTime Then
            ' Yesterday's date makes GenTxnFile pack only rows whose opdate equals it.
            GenTxnFile(Now().AddDays(-1))
            SendFile()
        End If
        ' The comparison above is by minute. Without this wait, each one-second tick inside the
        ' send minute would generate and send again. The timer is stopped meanwhile, so that
        ' DoEvents does not run its ticks inside this one.
        Timer1.Enabled = False
        While FormatFS(Now(), "HH:mm") = sSendTime
            Pause(5)
            DoEvents()
        End While
        Timer1.Enabled = True
L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorSave("fmMain_Timer1", "")
        Resume L0
        Resume Next
    End Sub
    ''' <summary>
    ''' Works in two passes. First it marks every unsent row that has a merchant as PACK, then
    ''' writes one file per merchant and marks that merchant's rows SEND. Rows with an empty
    ''' MerchantID are never packed.
    ''' </summary>
    Private Sub GenTxnFile(ByVal pdOPDate As Date)
        On Error GoTo L1
        WriteLog("開始產生上傳檔案*******************")
        Dim sOPDate As String = FormatFS(pdOPDate, "yyyyMMdd")
        Dim sDb As String
        Dim sConnStr As String
        Dim oTxnConn As FitsConnection
        sDb = App.Path & "\TELROLOR.mdb"
        If Not FileExists(sDb) Then
            WriteLog(sDb & "不存在")
            Exit Sub
        End If
        sConnStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sDb & ";Persist Security Info=False"
        oTxnConn = New FitsConnection(sConnStr)
        If Not oTxnConn.IsOpen Then
            WriteLog("無法開啟" & sDb)
            Exit Sub
        End If

        Dim sSQL As String = "update txndata set sendflag = 'PACK'  where MerchantID <> ''and ( sendflag  = '' or sendflag is null )  "
        ' The 2000/01/01 value from cmdResend selects every unsent opdate up to yesterday. The
        ' yyyyMMdd strings compare in date order. sOPDate becomes yesterday and is written into
        ' every detail line.
        If sOPDate <> "20000101" Then
            sSQL = sSQL & " and opdate = " & QuotStr(sOPDate, False)
        Else
            sOPDate = FormatFS(Now.AddDays(-1), "yyyyMMdd")
            sSQL = sSQL & " and opdate <= " & QuotStr(sOPDate, False)
        End If
        oTxnConn.Execute(sSQL, 0)
        ' Also picks up PACK rows left by an earlier run that failed before marking them SEND.
        sSQL = "select distinct MerchantID from txndata where sendflag = 'PACK'"
        Dim oRs As FitsRS
        oRs = oTxnConn.Execute(sSQL, 0)

        If oRs.EOF Then
            WriteLog("本次作業找不到要上傳的資料")
            oTxnConn.Close()
            Exit Sub
        End If
        Dim sFile As String
        Dim oRs2 As FitsRS
        Dim iRowCount As Integer
        Dim sTData As String
        Dim sMerchantID As String
        Dim iTradeAmt As Integer
        Dim iDebitAmt As Integer
        Dim iRedeemAmt As Integer
        Dim sTradeDate As String
        Dim sTradeTime As String
        Dim sStoreID As String
        Dim sPosId As String
        Dim sTradeType As String
        Dim sTxnNo As String
        Dim sOrgTxnNo As String
        Dim sRemark As String
        While Not oRs.EOF
            sMerchantID = oRs("MerchantID") & ""
            If sMerchantID = "" Then Continue While

            ' The name carries today's date, not the operation date, so a resend later the same
            ' day overwrites the scheduled file of that merchant.
            sFile = AddBackslash(mFilePath, "\") & "telrolor_o2o_trx_" & sMerchantID & "_" & FormatFS(Now, "yyyyMMdd") & "_S.txt"
            If FileExists(sFile) Then File.Delete(sFile)

            sSQL = "select * from txndata  where sendflag = 'PACK'   and MerchantID = " & QuotStr(sMerchantID, False) & " order by rno "

            oRs2 = oTxnConn.Execute(sSQL, 0)
            sTData = ""
            iRowCount = 0
            If Not oRs2.EOF Then
                ' The header is "H", then 12 date-time digits, then 335 spaces: 348 characters in
                ' all. The trailer is built to the same length.
                sTData = "H" & FormatFS(Now, "yyyyMMddHHmm")
                sTData = sTData & Space(335)
                WriteText(sTData, sFile, Nothing)
            End If
            While Not oRs2.EOF
                iRowCount = iRowCount + 1
                sTradeDate = oRs2("TradeDate") & ""
                sTradeTime = oRs2("TradeTime") & ""
                sStoreID = oRs2("StoreID") & ""
                sPosId = oRs2("POSID") & ""
                sTradeType = oRs2("TradeType") & ""
                sTxnNo = oRs2("TxnNo") & ""
                sOrgTxnNo = oRs2("RTxnNO") & ""
                iTradeAmt = Convert.ToInt32(ValFS(oRs2("TradeAmt") & ""))
                iDebitAmt = Convert.ToInt32(ValFS(oRs2("DebitAmt") & ""))
                iRedeemAmt = Convert.ToInt32(ValFS(oRs2("RedeemAmt") & ""))
                sRemark = ValFS(oRs2("Remark") & "")
                sTData = "I"
                ' The widths passed in add up to 334 characters, plus TradeDate and TradeTime,
                ' which are appended without padding. The line matches the 348 of the header only
                ' when those two fields together are 14 characters.
                sTData = sTData & FixLenLeft("TELROLOR", 20)
                sTData = sTData & sOPDate
                sTData = sTData & sTradeDate
                sTData = sTData & sTradeTime
                sTData = sTData & FixLenLeft(sMerchantID, 20)
                sTData = sTData & FixLenLeft(sStoreID, 32)
                sTData = sTData & FixLenLeft(sPosId, 32)
                sTData = sTData & "2"
                sTData = sTData & FixLenLeft(sTradeType, 2)
                sTData = sTData & FixLenLeft(sTxnNo, 60)
                sTData = sTData & FixLenLeft(sOrgTxnNo, 60)
                ' The sign is dropped, and two zeros are appended after the 8-wide amount. For
                ' example, 125 becomes that field followed by "00".
                sTData = sTData & FixLenRightWith0(Math.Abs(iTradeAmt), 8) & "00"
                sTData = sTData & FixLenRightWith0(Math.Abs(iDebitAmt), 8) & "00"
                sTData = sTData & FixLenRightWith0(Math.Abs(iRedeemAmt), 8) & "00"
                sTData = sTData & Space(68)
                WriteText(sTData, sFile, Nothing)
                oRs2.MoveNext()
            End While
            ' The trailer count equals the number of detail lines written for this merchant.
            sTData = "T" & FixLenRightWith0(iRowCount, 8)
            sTData = sTData & Space(339)
            WriteText(sTData, sFile, Nothing)

            ' Only this merchant's PACK rows are marked SEND, with the time and the file name, so
            ' the mark follows only a fully written file.
            sSQL = "update txndata set sendflag = 'SEND' ,  sendDate =  " & QuotStr(FormatFS(Now, "yyyy/MM/dd HH:mm"), False) & _
                   ", sendFile = " & QuotStr(GetFileName(sFile), False) & _
                   " where sendflag = 'PACK'   and MerchantID = " & QuotStr(sMerchantID, False)
            oTxnConn.Execute(sSQL, 0)
            oRs.MoveNext()
            WriteLog(GetFileName(sFile) & "已轉出,筆數為:" & iRowCount)
        End While
        WriteLog("檔案轉出作業完成!")
L0:
        On Error Resume Next
        ' Reached on success and after errors alike, so the connection is closed on both paths.
        oTxnConn.Close()
        Exit Sub
L1:
        ErrorSave("fmMain_GenTxnFile", "")
        ' A file cut short by the error is not left to be uploaded; its rows stay PACK for the next run.
        If FileExists(sFile) Then File.Delete(sFile)
        Resume L0
        Resume Next
    End Sub

    ''' <summary>
    ''' Uploads every file in FilePath, not only this run's. A failed upload stays there and is
    ''' tried again next time. An empty FTPHost or a failed Open ends the upload with no log line.
    ''' </summary>
    Private Sub SendFile()
        On Error GoTo L1
        WriteLog("開始檔案上傳作業*******************")
        Dim sHost As String = getIni("FTPHost")
        Dim oFTP As FitsFTP
        Dim sUser As String = getIni("FTPUser")
        Dim sPWS As String = getIni("FTPPassword")
        If sHost = "" Then Exit Sub
        oFTP = New FitsFTP(sHost, sUser, sPWS, "", "")

        If Not oFTP.Open() Then Exit Sub
        Dim sDir As String = getIni("UploadDir")
        If sDir = "" Then sDir = "."
        If Not oFTP.ChDir(sDir) Then
            oFTP.Close()
            Exit Sub
        End If
        For Each sFile As String In Directory.GetFiles(mFilePath)
            If oFTP.PutFile(sFile, GetFileName(sFile), "") Then
                WriteLog(GetFileName(sFile) & "上傳成功!")
                ' A file of the same name moved there earlier the same day is replaced.
                File.Delete(AddBackslash(mLogPath, "\") & GetFileName(sFile))
                File.Move(sFile, AddBackslash(mLogPath, "\") & GetFileName(sFile))
            Else
                WriteLog(GetFileName(sFile) & "上傳失敗!")
            End If
        Next sFile

        ' Closed here and again at L0. The second close runs under Resume Next.
        oFTP.Close()
        WriteLog("檔案上傳作業完成!")
L0:
        On Error Resume Next
        oFTP.Close()
        Exit Sub
L1:
        ErrorSave("fmMain_SendFile", "")
        Resume L0
        Resume Next
    End Sub


    Private Sub cmdResend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdResend.Click
        On Error GoTo L1
        ' This date is the value GenTxnFile treats as the catch-up case. The button is visible
        ' only while the job is paused.
        GenTxnFile(CVDate("2000/01/01"))
        SendFile()
        frmMsg.ShowMsg("補傳工作完成", 10, False)
L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorSave("fmMain_SendFile", "")
        Resume L0
        Resume Next

    End Sub

End Class
