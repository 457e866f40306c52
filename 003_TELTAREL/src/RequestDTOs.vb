Namespace TELTAREL
''' <summary>
''' Pairs two integer ids under the names Huerfana and Oficial. It is the item type of
''' ImportarAbaRequestDTO.Fusiones.
''' </summary>
Public Class FusionListaDTO
    Public Property Huerfana As Integer
    Public Property Oficial As Integer
End Class

Public Class ImportarAbaRequestDTO
    Public Property Archivo As String = ""
    Public Property UsuarioRed As String = ""
    Public Property ClaveRed As String = ""
    Public Property ValorMinimo As Decimal = 50
    Public Property Meses As Integer = 12
    Public Property UnirEtiquetas As Boolean = True
    Public Property SoloAnalizar As Boolean = False
    Public Property AlmacenPrincipal As String = ""
    ''' <summary>
    ''' Fusiones has no initializer, so it is Nothing when the request omits it. Check it before
    ''' iterating.
    ''' </summary>
    Public Property Fusiones As List(Of FusionListaDTO)
    ''' <summary>
    ''' AceptarAdvertencias, like UnirEtiquetas, defaults to True, so a body that leaves them out
    ''' gets both enabled.
    ''' </summary>
    Public Property AceptarAdvertencias As Boolean = True
    Public Property CarpetaFotos As String = ""
    Public Property SoloFotos As Boolean = False
    Public Property SoloExistencias As Boolean = False
    ''' <summary>Si se inyecta la foto de existencias, aplica el
    ''' cuadre real con kardex datado (registros de traspaso, día de la foto) de
    ''' los diferenciales contra inventario actual.</summary>
    Public Property AplicarCuadre As Boolean = False
    ''' <summary>Con el cuadre real y CeroConKardex, los artículos
    ''' que la foto no reporta se entienden en existencia 0 y salen en diferencia,
    ''' medidos desde el último día sin movimiento.</summary>
    Public Property CeroAusentes As Boolean = True
    ''' <summary>Si se inyecta la foto de saldos de cartera, la
    ''' cuadra contra cuentas por cobrar/pagar reales; aplicar deja la cuenta
    ''' puente (310/212) como contrapartida. Comparte CorridaId con el cuadre de existencias (AplicarCuadre).</summary>
    Public Property SoloSaldos As Boolean = False
End Class

Public Class CuadreCarteraRequestDTO
    ''' <summary>
    ''' Cxc and Cxp are also Nothing when omitted. Filas in CuadreExistenciasRequestDTO differs,
    ''' because it starts as an empty list.
    ''' </summary>
    Public Property Cxc As List(Of CarteraAbaPos.FilaFotoCarteraDTO)
    Public Property Cxp As List(Of CarteraAbaPos.FilaFotoCarteraDTO)
    Public Property Aplicar As Boolean
End Class

Public Class CuadreExistenciasRequestDTO
    Public Property Filas As New List(Of CuadreExistenciasAbaPos.FilaFotoExistenciaDTO)
    Public Property Aplicar As Boolean
    ''' <summary>Sobre el stock completo: ceros operativos para
    ''' los artículos no listados, con kardex y hasta el día de la foto.</summary>
    Public Property CeroAusentes As Boolean = True
    ''' <summary>Reusa una CorridaId del bodegazo vigente: así el cuadre
    ''' de inventario (registros) y la compra-ventas (documentos) quedan ligados
    ''' por el mismo identificador y la reversa desovilla uno junto al otro.</summary>
    Public Property CorridaId As String = ""
End Class

Public Class EstadoImportacionAbaDTO
    Public Property Id As String = ""
    ''' <summary>
    ''' A newly constructed status reports SIN_EJECUCIONES until Estado is assigned.
    ''' </summary>
    Public Property Estado As String = "SIN_EJECUCIONES"
    Public Property Paso As String = ""
    Public Property Esquema As String = ""
    Public Property EmpresaId As Integer
    Public Property Archivo As String = ""
    Public Property SoloAnalizar As Boolean
    ''' <summary>
    ''' Inicio and Fin are nullable, so a status may carry no start or end time.
    ''' </summary>
    Public Property Inicio As DateTime?
    Public Property Fin As DateTime?
    Public Property Errores As New List(Of String)
    Public Property Reporte As New List(Of String)
    Public Property ArchivoReporte As String = ""
End Class
End Namespace
