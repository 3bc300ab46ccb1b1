' Stand-in for the maker's key library, which can't be had. keyGen returns the hex MD5 digest of
' the text joined with a secret made afresh at each start, so no stored register code ever passes.
Namespace AuthKeyGenerator

    Public Enum KeyGenHashingAlgorithm
        MD5
    End Enum

    Public Class KeyGenerator
        Private Shared ReadOnly Secret As String = Guid.NewGuid().ToString("N")

        Public Sub New(ByVal algorithm As KeyGenHashingAlgorithm)
        End Sub

        Public Function keyGen(ByVal text As String) As String
            Using hasher As MD5 = MD5.Create()
                Dim digest As Byte() = hasher.ComputeHash(Encoding.UTF8.GetBytes(text & Secret))
                Return BitConverter.ToString(digest).Replace("-", "")
            End Using
        End Function
    End Class

End Namespace
