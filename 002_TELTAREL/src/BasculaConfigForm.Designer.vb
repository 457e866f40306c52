Partial Class BasculaConfigForm
    Inherits Form

    ' Selector del puerto COM.
    Private ReadOnly cboPuerto As New ComboBox()
    ' Velocidad en baudios.
    Private ReadOnly cboBaudRate As New ComboBox()
    ' Marca/protocolo del modelo de bascula.
    Private ReadOnly cboProtocolo As New ComboBox()
    ' Muestra la conexion actual ("Conectada" / "Desconectada").
    Private ReadOnly lblEstadoConexion As New Label()
    ' Muestra el ultimo peso recibido.
    Private ReadOnly lblPeso As New Label()
    ' Muestra si el peso esta estable o va en movimiento.
    Private ReadOnly lblEstabilidad As New Label()
    ' Conecta/desconecta el puerto COM.
    Private ReadOnly btnConectar As New Button()
    ' Pide un peso a la bascula (algunas requieren que se pida; otras transmiten solas).
    Private ReadOnly btnLeerPeso As New Button()
    ' Guarda la configuracion elegida sin tener que conectar.
    Private ReadOnly btnGuardar As New Button()
End Class
