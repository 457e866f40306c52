Imports System.Data.Common
Imports Microsoft.Data.Sqlite

Partial Public Class PrincipalForm
    Inherits Form

    ' Selector de escritorios virtuales

    ' Icono persistente en la barra de accesos — siempre visible para detectar pendientes
    ' y abrir Servicio al Cliente de un solo click con notificación nativa de Windows.

    ' Barra de estado inferior

    ' Reloj global 'Dinero por recibir': cada minuto revisa si se cumplió el
    ' tiempo de espera desde 'Informar envío' para alguno y avisa con
    ' notificación nativa de Windows (con click para abrir).
    Private avisandoDineroPorRecibir As Boolean

    ' Reportes (Archivo > Informes) ya colocados en el menú. Se usa para que el
    ' timer de autodetección no dispare balloons repetidos por el mismo archivo
    ' que el usuario decidió NO agregar.

    ' Control de accesos (cache de los accesos del usuario actual)
    Private accesosUsuario As List(Of AccesosUsuarioDTO)
    ''' <summary>
    ''' Three states: Nothing means no value has been set yet, which is not the same as False. Check
    ''' HasValue before reading Value.
    ''' </summary>
    Private whatsAppConfigurado As Boolean?
End Class
