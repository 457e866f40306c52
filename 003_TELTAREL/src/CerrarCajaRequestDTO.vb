Namespace TELTAREL
''' <summary>
''' Request to close a shift. The three ficha fields are separate entries for separate steps:
''' another cashier's register, the count difference and the close itself. DesdeSupervision is False
''' when omitted.
''' </summary>
Public Class CerrarCajaRequestDTO
    ''' <summary>
    ''' Long, matching the session ids listed in AutoCierreResultadoDTO.Sesiones.
    ''' </summary>
    Public Property CajaSesionId As Long
    Public Property UsuarioId As Integer
    Public Property EfectivoContado As Decimal
    Public Property Observaciones As String
    ''' <summary>
    ''' Denominaciones físicas que el cajero contó en el corte. Se
    ''' guardan en el snapshot CajaSesion.DesgloseCierre. Vacío o
    ''' null acepta (cierre simple sin desglose).
    ''' </summary>
    Public Property Denominaciones As List(Of DenominacionConteoDTO)
    ''' <summary>
    ''' Ficha digitada por el cajero cuando la caja pertenece a otro
    ''' cajero (multiusuario).
    ''' </summary>
    Public Property FichaCajaAjena As String
    ''' <summary>
    ''' Ficha digitada para confirmar el refuerzo del ajuste de
    ''' arqueo (Aceptar forzar cobro/pago).
    ''' </summary>
    Public Property FichaDiferencia As String
    ''' <summary>
    ''' Ficha digitada al aceptar el cierre.
    ''' </summary>
    Public Property FichaCierre As String
    ''' <summary>
    ''' Snapshot opcional de contingencias al aceptar el cierre.
    ''' Tiene precedencia sobre los flags actuales de Turno.Contingencia*
    ''' cuando el cliente lo provee (caso típico: el cajero activó un
    ''' modo de contingencia y cerró el turno desde el mismo modal).
    ''' </summary>
    Public Property Contingencia As ContingenciaTurnoDTO
    ''' <summary>
    ''' True si el cierre se disparó desde el botón "Cerrar" del modal
    ''' de Supervisión. La auditoría de cierre/abandono debe guardar el
    ''' origen como "Supervisión".
    ''' </summary>
    Public Property DesdeSupervision As Boolean
End Class
End Namespace
