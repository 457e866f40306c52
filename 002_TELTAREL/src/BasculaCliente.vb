''' <summary>
''' Configuración de la báscula conectada por puerto serie a la PC
''' (Puerto/BaudRate/Protocolo), guardada en la configuración del cliente.
''' </summary>
Public Module BasculaCliente

    Public ReadOnly Property RutaConfiguracion As String
        Get
            Return ConfigCliente.Ruta
        End Get
    End Property

    ''' <summary>
    ''' Lee la sección Bascula. Protocolo queda con su valor por defecto si
    ''' falta o no se reconoce.
    ''' </summary>
    Public Sub CargarConfiguracion(ByRef puertoCom As String, ByRef baudRate As Integer,
                                   ByRef protocolo As TELTAREL.BasculaPos.ProtocoloBascula)
        ' Defaults are set first, so every ByRef argument gets a value even when the section is
        ' missing.
        puertoCom = ""
        baudRate = 9600
        protocolo = Nothing

        Dim p = ConfigCliente.LeerBascula("Puerto")
        If p <> "" Then puertoCom = p
        Dim b = ConfigCliente.LeerBascula("BaudRate")
        Dim nb As Integer
        ' A BaudRate that is non-numeric, zero or negative keeps 9600.
        If b <> "" AndAlso Integer.TryParse(b, nb) AndAlso nb > 0 Then baudRate = nb
        Dim pr = ConfigCliente.LeerBascula("Protocolo")
        ' Enum.TryParse accepts a member name or a number. On failure it leaves the default enum
        ' value, the same as a missing entry.
        If pr <> "" Then [Enum].TryParse(pr, protocolo)
    End Sub

    Public Sub GuardarConfiguracion(puertoCom As String, baudRate As Integer, protocolo As TELTAREL.BasculaPos.ProtocoloBascula)
        ' The protocol is stored by name so CargarConfiguracion can parse it back.
        ConfigCliente.GuardarBascula(puertoCom, baudRate, protocolo.ToString())
    End Sub

End Module
