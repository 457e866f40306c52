Partial Public Class TableroReplicaForm

    Private ReadOnly lblPapel As New Label With {.AutoSize = False, .Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Bold)}
    Private ReadOnly lblLinea1 As New Label With {.AutoSize = False}
    Private ReadOnly lblLinea2 As New Label With {.AutoSize = False}
    Private ReadOnly lblVerificacion As New Label With {.AutoSize = False, .Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Bold)}
    Private ReadOnly gridSitios As New DataGridView() With {.Name = "gridSitios"}
    Private ReadOnly gridPendientes As New DataGridView() With {.Name = "gridPendientes"}
    Private txtBuscar As TextBox
    Private ReadOnly grpAcciones As New GroupBox() With {.Text = "Acciones"}
    Private ReadOnly acciones As New FlowLayoutPanel() With {.FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True}
    Private ReadOnly btnNuevo As New Button() With {.Text = "+ Nuevo sitio..."}
    Private ReadOnly btnRetomar As New Button() With {.Text = "Retomar el alta (archivo / esperar saludo)"}
    Private ReadOnly btnEmpujarPrecios As New Button() With {.Text = "Empujar precios"}
    Private ReadOnly btnOrdenes As New Button() With {.Text = "Ver ordenes del sitio"}
    Private ReadOnly btnCuarentena As New Button() With {.Text = "Ver cuarentena del sitio"}
    Private ReadOnly btnBitacora As New Button() With {.Text = "Ver bitacora del sitio"}
    Private ReadOnly btnReiniciar As New Button() With {.Text = "Reenviar todo desde cero..."}
    Private ReadOnly btnEliminar As New Button() With {.Text = "Eliminar sitio..."}
    Private ReadOnly btnAhora As New Button() With {.Text = "Sincronizar ahora"}
    Private ReadOnly btnVerificar As New Button() With {.Text = "Verificar ahora"}
    Private ReadOnly btnProbar As New Button() With {.Text = "Probar conexion"}
    Private ReadOnly btnConectar As New Button() With {.Text = "Conectar / reconfigurar..."}
    Private ReadOnly btnBitacoraMia As New Button() With {.Text = "Ver bitacora"}
    Private ReadOnly btnOrdenesMias As New Button() With {.Text = "Ver ordenes recibidas"}
    Private ReadOnly btnInmediatos As New Button() With {.Text = "Que sube al momento"}
    Private ReadOnly btnActualizar As New Button() With {.Text = "Actualizar"}
    Private ReadOnly temporizador As New Timer() With {.Interval = 30000}

End Class
