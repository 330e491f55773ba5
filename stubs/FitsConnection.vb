' Stand-in for the Fits library's database connection. Jet's OLE DB provider does not exist here,
' so the file that the connection string's Data Source names is opened with SQLite.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Public Class FitsConnection
    Private ReadOnly mConn As SqliteConnection

    Public Sub New(ByVal psConnectionString As String)
        Dim oBuilder As New DbConnectionStringBuilder() With {.ConnectionString = psConnectionString}
        mConn = New SqliteConnection("Data Source=" & CStr(oBuilder("Data Source")).Replace("\"c, Path.DirectorySeparatorChar) & ";FailIfMissing=True")
        Try
            mConn.Open()
        Catch ex As SqliteException
        End Try
    End Sub

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return mConn.State = Data.ConnectionState.Open
        End Get
    End Property

    Public Sub Close()
        mConn.Close()
    End Sub

    ' Values fill the ? placeholders of psSQL in order.
    Public Function Execute(ByVal psSQL As String, ByVal piOptions As Integer, ByVal ParamArray poValues() As Object) As FitsRS
        Using oCmd As New SqliteCommand(psSQL, mConn)
            For Each oValue As Object In poValues
                oCmd.Parameters.Add(New SqliteParameter() With {.Value = oValue})
            Next
            Dim oTable As New Data.DataTable()
            oTable.Load(oCmd.ExecuteReader())
            Return New FitsRS(oTable)
        End Using
    End Function
End Class

' Stand-in for the Fits library's record set: the rows of a query, read one at a time.
Public Class FitsRS
    Private ReadOnly mTable As Data.DataTable
    Private miRow As Integer = 0

    Friend Sub New(ByVal poTable As Data.DataTable)
        mTable = poTable
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return miRow >= mTable.Rows.Count
        End Get
    End Property

    Public Sub MoveNext()
        miRow += 1
    End Sub

    ' The field is found whatever the case of its name.
    Default Public ReadOnly Property Item(ByVal psField As String) As Object
        Get
            Return mTable.Rows(miRow)(psField)
        End Get
    End Property
End Class
