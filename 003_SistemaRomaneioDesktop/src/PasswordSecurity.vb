' Hashes passwords with PBKDF2 over HMAC-SHA256 into a self-describing string
' "PBKDF2$iterations$salt$digest", and checks a password against such a string. Verify reads the
' iteration count and salt back from the string, so hashes made with a different count still
' verify.
Imports System.Security.Cryptography

Public NotInheritable Class PasswordSecurity
    Private Const SaltSize As Integer = 16
    Private Const HashSize As Integer = 32
    Private Const Iterations As Integer = 100000

    Private Sub New()
    End Sub

    Public Shared Function Hash(password As String) As String
        ' A fresh 16-byte random salt per call makes two hashes of the same password differ.
        Dim salt(SaltSize - 1) As Byte
        RandomNumberGenerator.Create().GetBytes(salt)
        Dim digest = New Rfc2898DeriveBytes(password, salt, Iterations, HashAlgorithmName.SHA256).GetBytes(HashSize)
        Return $"PBKDF2${Iterations}${Convert.ToBase64String(salt)}${Convert.ToBase64String(digest)}"
    End Function

    Public Shared Function Verify(password As String, storedHash As String) As Boolean
        ' A null stored hash is treated as empty and fails the four-part check. Malformed Base64
        ' in the salt or digest parts makes FromBase64String throw instead of returning False.
        Dim parts = (If(storedHash, "")).Split("$"c)
        If parts.Length <> 4 OrElse parts(0) <> "PBKDF2" Then Return False
        Dim iterationCount As Integer
        If Not Integer.TryParse(parts(1), iterationCount) Then Return False
        Dim salt = Convert.FromBase64String(parts(2))
        Dim expected = Convert.FromBase64String(parts(3))
        ' Derives exactly as many bytes as the stored digest holds, so the comparison is
        ' length-matched.
        Dim actual = New Rfc2898DeriveBytes(password, salt, iterationCount, HashAlgorithmName.SHA256).GetBytes(expected.Length)
        ' Every byte pair is compared: the check does not stop at the first differing byte.
        Return actual.Length = expected.Length AndAlso actual.Zip(expected, Function(a, b) a Xor b).Aggregate(0, Function(acc, x) acc Or x) = 0
    End Function
End Class
