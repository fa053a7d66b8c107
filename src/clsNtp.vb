Public Class clsNtp

    Friend Shared Function aafGetNetworkTime() As DateTime
        Throw New NotImplementedException()
    End Function

End Class
