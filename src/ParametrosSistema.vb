Imports System.Configuration

''' <summary>
''' The program's settings table: names of the headers and of the answer's keys, paths and
''' messages. ServidorLicencias, the base address of the maker's server, comes from the app
''' config (ElriZo.exe.config).
''' </summary>
Public Class ParametrosSistema

    ''' <summary>
    ''' Filled once, when the class is first used, so ServidorLicencias keeps whatever AppSettings
    ''' gave at that moment, or Nothing if the key is absent. ReadOnly only fixes the field, so
    ''' callers can still change entries. Reading a key that is not listed, as in Item("x"), throws
    ''' KeyNotFoundException, and a key listed twice would make the type's initializer throw.
    ''' RutaBloqueo is a bare file name, so Licencia.EstaBloqueada looks for it in the process's
    ''' current directory, not in the program's folder that Encryption.SetEncrypt writes to.
    ''' LicenciaModulo and ModuloLicencia hold the same value.
    ''' </summary>
    Public Shared ReadOnly Item As New Dictionary(Of String, String) From {
        {"ServidorLicencias", ConfigurationManager.AppSettings("ServidorLicencias")},
        {"DebugLog", "0"},
        {"ContentType", "text/xml"},
        {"UserAgent", "User-Agent"},
        {"xPleskVersion", "X-Plesk-Version"},
        {"xElriZoVersion", "X-ElriZo-Version"},
        {"xElriZoFrom", "X-ElriZo-From"},
        {"xOSVersion", "X-OS-Version"},
        {"xProcessor", "X-Processor"},
        {"xNameServer", "X-Name-Server"},
        {"xNetServer", "X-Net-Server"},
        {"xMEMORY", "X-Memory"},
        {"ErrConsultandoInfoDorriro", "Error consultando la informacion del servidor, codigo HTTP "},
        {"ExceptionConsultandoInfoDorriro", "Excepcion consultando la informacion del servidor: "},
        {"ExceptionRevisandoAplicacion", "Excepcion revisando la aplicacion: "},
        {"RevisandoAplicacion", "Revisando la aplicacion"},
        {"RevisandoModulos", "Revisando los modulos"},
        {"VersionRemota", "Version remota: "},
        {"RutaPublicacion", "Ruta de publicacion: "},
        {"ArchivoGenerado", "actualizacion.txt generado con la ruta "},
        {"SecReqBackEnd", "ElriZo.exe"},
        {"SecReqMobile", "ElriZo.Mobile.dll"},
        {"VersionMobile", "VersionMobile"},
        {"LicenciaPlesk", "PLSKSERV"},
        {"LicenciaModulo", "PLSKMOD"},
        {"ModuloLicencia", "PLSKMOD"},
        {"ActualizarVersion", "ActualizarVersion"},
        {"LicenciaBloqueada", "LicenciaBloqueada"},
        {"ValorVerdadero", "true"},
        {"RutaActualizarVersion", "/actualizaciones/ElriZo"},
        {"RutaBloquearVersion", "/actualizaciones/ElriZo/bloqueada"},
        {"RutaBloqueo", "ElriZo.bloqueo"},
        {"MensajeLicenciaBloqueada", "La licencia de ElriZo esta bloqueada."},
        {"MensajeVersionBloqueada", "Esta version de ElriZo esta bloqueada."},
        {"ArchivoActualizacion", "actualizacion.txt"},
        {"ContenidoActualizacion", "Ruta="}
    }

End Class
