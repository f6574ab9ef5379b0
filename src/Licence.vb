Imports System.IO
Imports System.Reflection

Partial Public Class Service
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' True when the module's licence key, kept by Encryption.SetEncrypt from the server's answer,
    ''' is there and opens with the module's code.
    ''' </summary>
    Private Function CheckModuleLicense(ByVal modulo As String) As Boolean
        Dim fichero As String = Path.Combine(Path.GetDirectoryName([Assembly].GetExecutingAssembly().Location), modulo)
        Return File.Exists(fichero) AndAlso EncryptData.DecryptText(File.ReadAllText(fichero), modulo) <> String.Empty
    End Function

    ''' <summary>
    ''' The file holds the product's promotional code, ciphered as Encryption.SetEncrypt does. The
    ''' code is valid while the server accepts it and its expiry date has not passed.
    ''' </summary>
    Private Function CheckIfPromocionalCodeIsValid(ByVal producto As String, ByVal fichero As String) As Boolean
        If Not File.Exists(fichero) Then Return False
        Return ValidatePromocionalCode(EncryptData.DecryptText(File.ReadAllText(fichero), producto)) AndAlso Now < GlobalVariables.PromocionalCodeExpiredDate
    End Function

    ''' <summary>
    ''' Asks the maker's server about the code for this machine; ValidateLicense sets
    ''' PromocionalCodeExpiredDate.
    ''' </summary>
    Private Function ValidatePromocionalCode(ByVal codigo As String) As Boolean
        Return ValidateLicense(GlobalVariables.MachineName, codigo)
    End Function

    ''' <summary>
    ''' File version of a file in the program's folder; empty when it cannot be read.
    ''' </summary>
    Private Function GetFileVersion(ByVal fichero As String) As String
        Return SystemOS.File.GetVersionInfo(Path.Combine(Path.GetDirectoryName([Assembly].GetExecutingAssembly().Location), fichero))
    End Function

    ''' <summary>
    ''' Assembly version of a module in the program's folder; empty when there is none.
    ''' </summary>
    Private Function GetModuleVersion(ByVal modulo As String) As String
        Try
            Return AssemblyName.GetAssemblyName(Path.Combine(Path.GetDirectoryName([Assembly].GetExecutingAssembly().Location), modulo)).Version.ToString()
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Notes in the log that the server has an update for the module.
    ''' </summary>
    Private Sub MarcarActualizacion(ByVal modulo As String, Optional ByVal Data As List(Of String) = Nothing)
        GlobalVariables.LogApp.Reg(Logger.TipoMensaje.INFO, "Actualizacion pendiente: " & modulo, Data, False)
    End Sub

End Class

''' <summary>
''' Keeps a value the maker's server sends, ciphered with EncryptData under its own name, in a file
''' of that name in the program's folder.
''' </summary>
Public Class Encryption
    Public Shared Sub SetEncrypt(ByVal nombre As String, ByVal valor As String)
        File.WriteAllText(Path.Combine(Path.GetDirectoryName([Assembly].GetExecutingAssembly().Location), nombre), EncryptData.EncryptText(valor, nombre))
    End Sub
End Class

''' <summary>
''' The licence is blocked once CheckLicense has written the block file (RutaBloqueo).
''' </summary>
Public Class Licencia
    Public Shared Function EstaBloqueada() As Boolean
        Return File.Exists(ParametrosSistema.Item("RutaBloqueo"))
    End Function
End Class
