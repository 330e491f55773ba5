Option Compare Text

''' <summary>
''' Takes the transactions that POS clients send over TCP, one a line, and stores them in txndata.
''' </summary>
Class CClientHandle
    Public Event Notify(ByVal psMessage As String)
    Private mbStopJob As Boolean = False

    ' While True, no connection is accepted and nothing is stored.
    Public Property StopJob() As Boolean
        Get
            Return mbStopJob
        End Get
        Set(ByVal value As Boolean)
            mbStopJob = value
            RaiseEvent Notify(If(value, "Stop", "Start"))
        End Set
    End Property

    ' Listens on the settings' Port; each client is served on a thread of its own.
    Public Sub DoJob()
        Dim oListener As New TcpListener(Net.IPAddress.Any, Convert.ToInt32(ValFS(getIni("Port"))))
        Do
            Try
                If mbStopJob Then
                    oListener.Stop()
                    Threading.Thread.Sleep(200)
                Else
                    oListener.Start()
                    If oListener.Pending() Then
                        Dim oThread As New Threading.Thread(AddressOf Serve)
                        oThread.IsBackground = True
                        oThread.Start(oListener.AcceptTcpClient())
                    Else
                        Threading.Thread.Sleep(100)
                    End If
                End If
            Catch ex As Exception
                RaiseEvent Notify("CClientHandle_DoJob:" & ex.Message)
                Threading.Thread.Sleep(1000)
            End Try
        Loop
    End Sub

    ' Fields: MerchantID, TradeDate, TradeTime, StoreID, POSID, TradeType, TxnNo, RTxnNO, TradeAmt,
    ' DebitAmt, RedeemAmt, Remark. Each good line is answered OK, a bad one with the reason.
    Private Sub Serve(ByVal poClient As Object)
        Dim oClient As TcpClient = poClient
        Dim sDb As String = App.Path & "\TELROLOR.mdb"
        Try
            Dim oReader As New IO.StreamReader(oClient.GetStream())
            Dim oWriter As New IO.StreamWriter(oClient.GetStream()) With {.AutoFlush = True}
            Dim oConn As New FitsConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sDb & ";Persist Security Info=False")
            If Not oConn.IsOpen Then Throw New ApplicationException("無法開啟" & sDb)
            Dim sLine As String = oReader.ReadLine()
            While sLine IsNot Nothing AndAlso Not mbStopJob
                Try
                    Dim oValues As New List(Of Object)(sLine.Split(","c))
                    If oValues.Count <> 12 Then Throw New CommException("欄位數應為12,收到" & oValues.Count & ":" & sLine)
                    oValues.Insert(1, FormatFS(Now, "yyyyMMdd"))
                    oConn.Execute("insert into txndata (MerchantID, OPDate, TradeDate, TradeTime, StoreID, POSID, TradeType, TxnNo, RTxnNO, TradeAmt, DebitAmt, RedeemAmt, Remark) values (?,?,?,?,?,?,?,?,?,?,?,?,?)", 0, oValues.ToArray())
                    oWriter.WriteLine("OK")
                    RaiseEvent Notify("AddRecord")
                Catch ex As CommException
                    oWriter.WriteLine(ex.Message)
                    RaiseEvent Notify(ex.Message)
                End Try
                sLine = oReader.ReadLine()
            End While
        Catch ex As Exception
            RaiseEvent Notify("CClientHandle_Serve:" & ex.Message)
        Finally
            oClient.Close()
        End Try
    End Sub
End Class
