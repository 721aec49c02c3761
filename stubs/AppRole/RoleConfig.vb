' Stand-in for the maker's licence library (assembly AppRole). The file hash is computed for
' real, but no role is ever granted: CheckRole always refuses and Start gives no role.
Public Class RoleConfig

    Public Shared Pid As Integer
    Public Shared Pname As String

    ''' <summary>
    ''' The MD5 of the file, as lower-case hex.
    ''' </summary>
    Public Shared Function GetMd5Hash(ByVal fileName As String) As String
        Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create(), stream As IO.Stream = IO.File.OpenRead(fileName)
            Return BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", "").ToLower
        End Using
    End Function

    Public Function CheckRole() As Boolean
        Return False
    End Function

    Public Function Start() As String
        Return "0"
    End Function

End Class
