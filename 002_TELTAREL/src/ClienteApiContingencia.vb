Imports System.Net.Http
Imports TELTAREL.Offline

''' <summary>
''' La contingencia de ClienteApi: sin servidor (o con el modo sin servidor prendido) las llamadas
''' las contesta lo guardado en esta terminal (Offline.ContingenciaCliente), y lo que contesta el
''' servidor se espeja para entonces.
''' </summary>
Partial Public Module ClienteApi

    Private Sub Contingencia(metodo As String, rutaOUrl As String, json As String, intento As String, fallo As Boolean, ByRef respuesta As HttpResponseMessage)
        ' La caida la prende al instante, sin esperar al latido.
        If fallo Then ModoOffline.EntrarPorFalla()
        If Not fallo AndAlso Not ModoOffline.Activo Then Return
        respuesta = If(metodo = "POST",
                       ContingenciaCliente.RespuestaPostLocal(rutaOUrl, json, intento),
                       ContingenciaCliente.RespuestaLocal(rutaOUrl))
    End Sub

    Private Sub Espejar(ruta As String, json As String)
        ContingenciaCliente.Espejar(ruta, json)
    End Sub

    Private Sub MensajeSinServidorLocal(ByRef mensaje As String)
        mensaje = ContingenciaCliente.NecesitaServidor()
    End Sub

End Module
