' Stand-in for the Fits library's FTP client, through the framework's FtpWebRequest.
Imports System.Net

Public Class FitsFTP
    Private ReadOnly msHost As String
    Private ReadOnly mCredential As NetworkCredential
    Private msDir As String = ""

    ' psHost may carry ":port".
    Public Sub New(ByVal psHost As String, ByVal psUser As String, ByVal psPassword As String, ByVal psProxy As String, ByVal psPort As String)
        msHost = psHost
        mCredential = New NetworkCredential(psUser, psPassword)
    End Sub

    Public Function Open() As Boolean
        Return Request("", WebRequestMethods.Ftp.PrintWorkingDirectory, Nothing)
    End Function

    Public Function ChDir(ByVal psDir As String) As Boolean
        msDir = psDir & "/"
        Return Request("", WebRequestMethods.Ftp.ListDirectory, Nothing)
    End Function

    Public Function PutFile(ByVal psLocalFile As String, ByVal psRemoteName As String, ByVal psMode As String) As Boolean
        Return Request(psRemoteName, WebRequestMethods.Ftp.UploadFile, File.ReadAllBytes(psLocalFile))
    End Function

    Public Sub Close()
    End Sub

    ' True when the server carries out psMethod on psName in the current folder.
    Private Function Request(ByVal psName As String, ByVal psMethod As String, ByVal pbData() As Byte) As Boolean
        Try
            Dim oRequest As FtpWebRequest = WebRequest.Create("ftp://" & msHost & "/" & msDir & psName)
            oRequest.Method = psMethod
            oRequest.Credentials = mCredential
            oRequest.KeepAlive = False
            If pbData IsNot Nothing Then
                Using oStream As Stream = oRequest.GetRequestStream()
                    oStream.Write(pbData, 0, pbData.Length)
                End Using
            End If
            oRequest.GetResponse().Close()
            Return True
        Catch ex As WebException
            Return False
        End Try
    End Function
End Class
