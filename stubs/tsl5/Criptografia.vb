' Working replacement of tsl5's crypt (SHA1 of passwords) and serv_u (passwords in the form the
' Serv-U FTP server stores), written from their callers in VelreRex.
Imports System.Security.Cryptography
Imports System.Text

Namespace tsl5

    Public NotInheritable Class crypt
        Private Sub New()
        End Sub

        ''' <summary>SHA-1 of the UTF-8 text, as 40 lower-case hex digits.</summary>
        Public Shared Function SHA1(Texto As String) As String
            Using h = Security.Cryptography.SHA1.Create
                Return Hex(h.ComputeHash(Encoding.UTF8.GetBytes(If(Texto, ""))))
            End Using
        End Function

        Friend Shared Function Hex(Bytes As Byte()) As String
            Return String.Concat(Bytes.Select(Function(b) b.ToString("x2")))
        End Function
    End Class

    Public NotInheritable Class serv_u
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A Serv-U MD5 password: two random lower-case letters (the salt) followed by the MD5 of
        ''' salt and password in upper-case hex.
        ''' </summary>
        Public Shared Function GeneraMD5(Contraseña As String) As String
            Dim r = New Random(Guid.NewGuid.GetHashCode)
            Dim Sal = ChrW(AscW("a"c) + r.Next(26)) & ChrW(AscW("a"c) + r.Next(26))
            Return Sal & MD5Sal(Sal, Contraseña)
        End Function

        Private Shared Function MD5Sal(Sal As String, Contraseña As String) As String
            Using h = MD5.Create
                Return crypt.Hex(h.ComputeHash(Encoding.UTF8.GetBytes(Sal & If(Contraseña, "")))).ToUpperInvariant
            End Using
        End Function
    End Class

End Namespace
