' Empty internal class in the Net namespace, declaring no members.
Namespace Net
    Friend Class CredentialCache

    End Class
End Namespace
