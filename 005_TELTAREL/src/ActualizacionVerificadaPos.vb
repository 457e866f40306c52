Imports System.Text.Json

''' <summary>
''' Marca de actualizacion en curso del servidor. Se anota antes de instalar y
''' se borra cuando el servidor nuevo confirma su arranque. Si la marca sigue
''' ahi, la actualizacion no dejo el servidor arriba y se puede avisar de ello.
''' </summary>
Public Module ActualizacionVerificadaPos

    Private ReadOnly Property Carpeta As String
        Get
            Return CarpetaMaquina.Raiz
        End Get
    End Property
    Private ReadOnly Property Archivo As String
        Get
            Return System.IO.Path.Combine(Carpeta, "actualizacion_en_curso.json")
        End Get
    End Property

    ''' <summary>
    ''' Anota la marca de actualizacion en curso (version de origen y de destino)
    ''' en la carpeta raiz de la maquina.
    ''' </summary>
    Public Sub Anotar(versionActual As String, versionNueva As String)
        ' Any failure leaves no marker, and then no warning can appear later.
        Try
            System.IO.Directory.CreateDirectory(Carpeta)
            Dim sello As New MarcaActualizacionDTO With {
                 .Desde = If(versionActual, ""),
                 .Hacia = If(versionNueva, ""),
                 .Iniciada = Date.Now,
                 .Intentos = 0
             }
            ' Overwrites any earlier marker. A second update before confirmation replaces Desde
            ' and Hacia and resets Intentos to 0.
            System.IO.File.WriteAllText(Archivo, JsonSerializer.Serialize(sello))
        Catch
            'Que no se pueda escribir la marca no debe tumbar la actualizacion: se prefiere instalar
        End Try
    End Sub

    ''' <summary>
    ''' El servidor llama a esto en el arranque: si hay una marca de
    ''' actualizacion en curso, el arranque la confirma, se borra y se devuelve.
    ''' Devuelve <b>Nothing</b> si no habia actualizacion en curso o si la marca
    ''' no se pudo leer.</summary>
    Public Function ConfirmarArranque() As MarcaActualizacionDTO
        Try
            If Not System.IO.File.Exists(Archivo) Then Return Nothing
            Dim marca = JsonSerializer.Deserialize(Of MarcaActualizacionDTO)(System.IO.File.ReadAllText(Archivo))
            ' Deleted as soon as it is read, so a second call in the same start returns Nothing.
            ' JSON "null" also deletes the file and returns Nothing.
            System.IO.File.Delete(Archivo)
            Return marca
        Catch
            'Una marca ilegible no sirve de nada: se intenta borrar y se sigue
            Try : System.IO.File.Delete(Archivo) : Catch : End Try
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Si quedo pendiente una actualizacion que no dejo el servidor arriba,
    ''' devuelve el aviso para el operador. Devuelve cadena vacia cuando no hay
    ''' un pendiente o la marca no se puede leer.</summary>
    Public Function AvisoDeActualizacionQueNoLevanto() As String
        Try
            If Not System.IO.File.Exists(Archivo) Then Return ""
            ' Read-only. The warning repeats on every call until ConfirmarArranque deletes the
            ' marker.
            Dim marca = JsonSerializer.Deserialize(Of MarcaActualizacionDTO)(System.IO.File.ReadAllText(Archivo))
            If marca Is Nothing Then Return ""
            Return "La actualizacion a la version " & marca.Hacia & " (desde la " & marca.Desde &
                ", del " & marca.Iniciada.ToString(FormatoPos.FormatoFechaHora) &
                ") NO dejo el servidor arriba al primer intento. " &
                "Revisa " & System.IO.Path.Combine(Carpeta, "errores_arranque.txt") &
                " antes de volver a actualizar."
        Catch
            'El aviso es un plus: si la marca esta corrupta no se avisa nada
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Suma un intento fallido de arranque a la marca de actualizacion en curso,
    ''' si la hay.</summary>
    Public Sub AnotarIntentoFallido()
        Try
            If Not System.IO.File.Exists(Archivo) Then Return
            Dim marca = JsonSerializer.Deserialize(Of MarcaActualizacionDTO)(System.IO.File.ReadAllText(Archivo))
            If marca Is Nothing Then Return
            ' Only counted; the warning text does not use Intentos.
            marca.Intentos += 1
            System.IO.File.WriteAllText(Archivo, JsonSerializer.Serialize(marca))
        Catch
            'No anotarlo no cambia nada: el aviso al operador queda igual
        End Try
    End Sub

End Module

''' <summary>
''' Serialized with default JsonSerializer settings, so the JSON keys are the property names as
''' written.
''' </summary>
Public Class MarcaActualizacionDTO

    ''' <summary>Version desde la que vino la actualizacion.</summary>
    Public Property Desde As String = ""

    ''' <summary>Version a la que se quiso subir.</summary>
    Public Property Hacia As String = ""

    ''' <summary>Cuando se escribio la marca.</summary>
    Public Property Iniciada As Date

    ''' <summary>Cuantas veces se intento arrancar el servidor sin confirmar la marca.</summary>
    Public Property Intentos As Integer
End Class
