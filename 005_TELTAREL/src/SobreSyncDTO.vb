''' <summary>
''' Sobre de sincronizacion generico entre cualquier aplicacion que se valide
''' contra el sistema (POS, app movil, otros). El sistema central no asume
''' nada: propaga lo que llego y devuelve lo que el cliente necesita.
'''
''' Token: identifica la puerta (aplicacion) que se valida.
''' Codigo: identifica la sesion de sincronizacion del cliente.
''' Version: identifica algoritmos/versiones del protocolo entre dos clientes
''' de la misma aplicacion; el servidor solo hace eco.
''' </summary>
Public Class SobreSyncDTO
    ''' <summary>Identificador de sesion de sincronizacion</summary>
    Public Property Codigo As String = ""
    ''' <summary>Token identificador de la puerta (aplicacion)</summary>
    Public Property Token As String = ""
    ''' <summary>Version del algoritmo/protocolo - solo eco en el servidor</summary>
    Public Property Version As String = ""
    ''' <summary>Paquete de transaccion de negocio</summary>
    Public Property Paquete As PaqueteSyncDTO
    ''' <summary>Marcas (timestamps) que indican la cola de sincronizacion vigente</summary>
    Public Property Marcas As New Dictionary(Of String, Long)
    ''' <summary>Fecha desde la cual se solicitan catalogos nuevos (Nothing = catalogos iniciales)</summary>
    Public Property DesdeCatalogo As DateTime?
End Class
