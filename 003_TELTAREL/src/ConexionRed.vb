Imports System.Runtime.InteropServices

Namespace TELTAREL
''' <summary>
''' Conecta y suelta un recurso compartido de Windows (\\equipo\recurso) con un usuario de red,
''' para que el servidor vea un archivo que su propia cuenta no alcanza. Fuera de Windows no hay
''' recursos de ese tipo que conectar.
''' </summary>
Public Module ConexionRed

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure RecursoRed
        Public Alcance As Integer
        Public Tipo As Integer
        Public TipoVista As Integer
        Public Uso As Integer
        Public NombreLocal As String
        Public NombreRemoto As String
        Public Comentario As String
        Public Proveedor As String
    End Structure

    <DllImport("mpr.dll", CharSet:=CharSet.Unicode, EntryPoint:="WNetAddConnection2W")>
    Private Function WNetAddConnection2(ByRef recurso As RecursoRed, clave As String, usuario As String, banderas As Integer) As Integer
    End Function

    <DllImport("mpr.dll", CharSet:=CharSet.Unicode, EntryPoint:="WNetCancelConnection2W")>
    Private Function WNetCancelConnection2(nombre As String, banderas As Integer, forzar As Boolean) As Integer
    End Function

    Public Sub Conectar(recurso As String, usuario As String, clave As String)
        If Not OperatingSystem.IsWindows() Then
            Throw New PlatformNotSupportedException("Este servidor no es Windows: no puede conectar " & recurso & " con usuario de red. Copia el archivo a una carpeta del servidor.")
        End If
        Dim r As New RecursoRed With {.Tipo = 1, .NombreRemoto = recurso}
        Dim codigo = WNetAddConnection2(r, clave, usuario, 0)
        ' 1219: ya hay una conexion a ese recurso con otras credenciales; se usa la que hay.
        If codigo <> 0 AndAlso codigo <> 1219 Then Throw New ComponentModel.Win32Exception(codigo)
    End Sub

    Public Sub Desconectar(recurso As String)
        If Not OperatingSystem.IsWindows() Then Return
        Try
            WNetCancelConnection2(recurso, 0, True)
        Catch
        End Try
    End Sub

End Module
End Namespace
