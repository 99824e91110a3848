' Stand-in for the maker's MeloongCore library, which no registry serves: only the members the project calls.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public NotInheritable Class CryptographyUtils

    Public Enum HashMethod
        Sha256
    End Enum

    ''' <summary>
    ''' The hash of a file's bytes, as lower-case hex.
    ''' </summary>
    Public Shared Function ComputeFileHash(FilePath As String, Method As HashMethod) As String
        Using Stream = File.OpenRead(FilePath)
            Return Convert.ToHexStringLower(SHA256.HashData(Stream))
        End Using
    End Function

    ''' <summary>
    ''' The hash of a text's UTF-8 bytes, as lower-case hex.
    ''' </summary>
    Public Shared Function ComputeHash(Text As String, Method As HashMethod) As String
        Return Convert.ToHexStringLower(SHA256.HashData(Encoding.UTF8.GetBytes(Text)))
    End Function

End Class
