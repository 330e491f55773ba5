' An application exception whose message is the reason text it is given.
Option Compare Text

Class CommException
    Inherits ApplicationException

    Sub New(ByVal Reason As String)
        MyBase.New(Reason)
    End Sub

End Class
