Imports System.Text.RegularExpressions
Imports TELTAREL.Core

''' <summary>
''' Corre una operación que mueve dinero. Si el servidor la rechaza por
''' cruce de repositorio, repositorio ajeno, cancelación de CFDI o
''' sobregiro/ampliación de proyecto, pide la autorización y corre la
''' operación de nuevo con la ficha, dos veces como máximo.
''' </summary>
Public Module AutorizacionDinero

    ''' <summary>
    ''' Runs accion at most three times: first without a token, then once after each granted
    ''' authorization. A failure on the third run propagates unchanged.
    ''' </summary>
    Public Function ConFicha(Of T)(accion As Func(Of String, T)) As T
        Dim ficha As String = Nothing
        For intento As Integer = 0 To 2
            Try
                Return accion(ficha)
            Catch ex As Exception When intento < 2
                ' Only messages shaped like "CODE[id]: text" are handled, where group 2 is the
                ' record id and group 3 the reason. Any other error is rethrown.
                Dim m = Regex.Match(ex.Message,
                    "(CRUCE_REPOSITORIO|REPOSITORIO_AJENO|CANCELAR_CFDI|PROYECTO_SOBREGIRO|PROYECTO_AMPLIACION)\[(\d+)\]:\s*(.*)",
                    RegexOptions.Singleline)
                If Not m.Success Then Throw
                ' The table follows the code: CANCELAR_CFDI uses ven_documentos, PROYECTO_* uses
                ' fin_proyectos, and everything else uses tes_repositorios_financieros.
                Dim resultado = MotorAutorizacionesPos.SolicitarAutorizacion(
                    True, m.Groups(1).Value, m.Groups(3).Value, Nothing, Nothing,
                    If(m.Groups(1).Value = "CANCELAR_CFDI", "ven_documentos",
                    If(m.Groups(1).Value.StartsWith("PROYECTO_"), "fin_proyectos", "tes_repositorios_financieros")),
                    m.Groups(2).Value, Nothing, Nothing, m.Groups(1).Value, Sesion.SucursalPrincipalID, True)
                ' A refusal or an empty token ends the retries with OperationCanceledException.
                If Not resultado.Autorizado OrElse String.IsNullOrEmpty(resultado.Ficha) Then
                    Throw New OperationCanceledException("Sin la autorizacion no se movio el dinero.")
                End If
                ficha = resultado.Ficha
            End Try
        Next
        Return accion(ficha)
    End Function

End Module
