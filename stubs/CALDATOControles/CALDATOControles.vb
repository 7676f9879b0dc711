' Stand-in for the maker's control library CALDATOControles: only the members that the plug-in
' calls. Idiomas holds no translations, RegWin goes to the registry through Microsoft.Win32, and
' Encriptar decrypts files made by openssl enc -aes-256-cbc -pbkdf2 (see the README).
Public Class Idiomas
    ' There are no translations, so the language chosen changes nothing.
    Public Sub FuerzoClaveIdioma(ByVal clave As String, ByVal idioma As String)
    End Sub
    Public Function msg(ByVal texto As String) As String
        Return texto
    End Function
    Public Function msg(ByVal numero As Integer, ByVal texto As String) As String
        Return texto
    End Function
End Class

Public Class RegWin
    Public ReadOnly NombreEmpresa As String = ""
    Public Sub New(ByVal modo As Boolean)
    End Sub
    ' clave is the whole key name, as HKEY_LOCAL_MACHINE\SOFTWARE\...; an empty text when missing.
    Public Function Leer_Valor(ByVal clave As String, ByVal nombre As String, ByVal opcion1 As Boolean, ByVal opcion2 As Boolean) As String
        Return CStr(Microsoft.Win32.Registry.GetValue(clave, nombre, ""))
    End Function
    Public Sub Escribir_Valor(ByVal clave As String, ByVal nombre As String, ByVal valor As String, ByVal opcion1 As Boolean, ByVal opcion2 As Boolean, ByVal opcion3 As Boolean)
        Microsoft.Win32.Registry.SetValue(clave, nombre, If(valor, ""))
    End Sub
End Class

Namespace Utilidades
    Public Class Encriptar
        ' origen: "Salted__", an 8-byte salt, then AES-256-CBC; key and IV from PBKDF2-SHA256 (10000
        ' rounds) of the password and the salt.
        Public Sub DecryptFile(ByVal origen As String, ByVal destino As String, ByVal clave As String)
            Dim datos As Byte() = IO.File.ReadAllBytes(origen)
            Dim derivados As New Security.Cryptography.Rfc2898DeriveBytes(clave, datos.Skip(8).Take(8).ToArray(), 10000, Security.Cryptography.HashAlgorithmName.SHA256)
            Using aes As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
                aes.Key = derivados.GetBytes(32)
                aes.IV = derivados.GetBytes(16)
                IO.File.WriteAllBytes(destino, aes.CreateDecryptor().TransformFinalBlock(datos, 16, datos.Length - 16))
            End Using
        End Sub
    End Class
End Namespace
