''' <summary>
''' Campo de un catalogo simple (tabla con codigo/nombre + algun booleano).
''' El auto-form del front pinta un control por campo: si trae <see cref="SiNo"/> usa
''' un toggle; si no, un texto obligatorio o no segun <see cref="Requerido"/>.
''' </summary>
Public Class CampoCatalogoSimpleDTO
    Public Property Nombre As String = ""       ' Columna en PostgreSQL.
    Public Property Etiqueta As String = ""     ' Texto que se muestra en el formulario.
    Public Property Requerido As Boolean        ' El navegador obliga a capturarlo.
    Public Property SiNo As Boolean             ' Pinta un toggle en vez de un texto.
End Class

''' <summary>
''' Un catalogo simple que el administrador puede editar sin una pantalla a medida.
''' Es lo que define el navegador generico <c>cat-simple</c>: cada catalogo aqui se
''' vuelve su propia ventana — la misma donde se crea, se editan y se borran sus registros.
'''
''' No son FKs reutilizables en el resto de las pantallas: son listas de opciones
''' que cada negocio tiene y que estaban hardcodeadas.
''' </summary>
Public Class CatalogoSimpleDTO
    Public Property Tabla As String = ""        ' Tabla en PostgreSQL.
    Public Property Titulo As String = ""       ' Como se le llama en el menu del sistema.
    Public Property Grupo As String = ""        ' Seccion del menu del sistema.
    Public Property Permiso As String = ""      ' Nodo de menu por el que el usuario obtiene permiso.
    Public Property Nota As String = ""         ' Para que sirve, en una linea.
    Public Property Campos As New List(Of CampoCatalogoSimpleDTO)() ' Los campos que se capturan en el formulario.
End Class

''' <summary>
''' Catalogos sencillos que antes estaban hardcodeados en el codigo o en la
''' interfaz (unidades de medida, marcas, zonas, formas de pago...) y que ahora
''' el administrador administra desde el sistema. Es un solo lugar con este
''' conjunto, para que las pantallas, los JOIN y la validacion de la capa
''' generica hablen todos del mismo lista de tablas.
''' </summary>
Public NotInheritable Class CatalogosSimplesDefinicion

    ''' <summary>
    ''' Private so the class is never instantiated; everything is reached through its shared
    ''' members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Table names must stay unique, because DeTabla returns the first match and any later
    ''' entry with the same table would never be found. Each Permiso is also the write
    ''' permission returned by PermisoDeEscritura.
    ''' </summary>
    Public Shared ReadOnly Todos As IReadOnlyList(Of CatalogoSimpleDTO) = New List(Of CatalogoSimpleDTO) From { ' --- Inventario ---
    Cat("cat_unidades_medida", "Unidades", "Inventario", "posUnidades",
        "Como se mide y se vende cada articulo.",
        C("codigo", "Codigo", True), C("descripcion", "Descripcion", True),
        SN("permite_decimales", "Permite decimales")),
    Cat("cat_grupos_articulo", "Grupos de articulos", "Inventario", "posGruposArticulos",
        "Agrupacion contable del articulo.",
        C("codigo", "Codigo", True), C("descripcion", "Descripcion", True),
        C("cuenta_costo_ventas", "Cuenta costo")),
    Cat("cat_marcas", "Marcas", "Inventario", "posMarcas",
        "De quien es el producto.",
        C("nombre", "Nombre", True)),
    Cat("cat_tipos_producto", "Tipos de producto", "Inventario", "posTiposProducto",
        "Que ES el articulo: normal, servicio, kit...",
        C("codigo", "Codigo", True), C("descripcion", "Descripcion", True),
        SN("requiere_precio_venta", "Requiere precio de venta")), ' --- Ventas / Cobranza ---
    Cat("cat_grupos_clientes", "Grupos de clientes", "Ventas", "posGruposClientes",
        "Para agrupar y filtrar la cartera.",
        C("codigo", "Codigo", True), C("descripcion", "Descripcion", True)),
    Cat("cat_zonas", "Zonas", "Ventas", "posZonas",
        "Donde estan los clientes y proveedores.",
        C("codigo", "Codigo", True), C("descripcion", "Descripcion", True)),
    Cat("cat_vendedores", "Vendedores", "Ventas", "posVendedores",
        "Quien atiende a cada cliente.",
        C("codigo", "Codigo", True), C("nombre", "Nombre", True)),
    Cat("cat_listas_precios", "Listas de precios", "Ventas", "posListasPrecios",
        "Las listas que se le asignan a cada cliente.",
        C("codigo", "Codigo", True), C("nombre", "Nombre", True),
        SN("es_default", "Default")), ' --- Compras ---
    Cat("cat_grupos_proveedores", "Grupos de proveedores", "Compras", "posGruposProveedores",
        "Para agrupar y filtrar a los proveedores.",
        C("codigo", "Codigo", True), C("descripcion", "Descripcion", True)), ' --- Punto de venta / Cobranza ---
    Cat("cat_formas_pago", "Formas de pago", "Punto de venta", "posFormasPago",
        "Con que se cobra.",
        C("codigo", "Codigo", True), C("nombre", "Nombre", True),
        SN("requiere_referencia", "Requiere referencia")),
    Cat("cat_conceptos_cobranza", "Conceptos de cobranza", "Cobranza", "cxcConceptos",
        "El concepto de un cargo, anticipo o bonificacion.",
        C("codigo", "Codigo", True), C("nombre", "Nombre", True),
        C("familia", "Familia (CXC/CXP/AMBAS)")), ' --- Configuracion del sistema ---
    Cat("cat_impuestos", "Impuestos", "Sistema", "posImpuestos",
        "Las tasas que se le cargan al articulo.",
        C("codigo", "Codigo", True), C("nombre", "Nombre", True),
        C("tipo", "Tipo", True), C("tasa", "Tasa")),
    Cat("sis_monedas", "Monedas", "Sistema", "posMonedas",
        "En que se cobra y a que tipo de cambio.",
        C("codigo", "Codigo", True), C("nombre", "Nombre", True),
        C("simbolo", "Simbolo"), C("tipo_cambio", "Tipo cambio"),
        SN("es_base", "Moneda base")), ' --- Logistica ---
    Cat("log_puntos_revision", "Puntos de revision", "Logistica", "logPuntosRevision",
        "Lo que se revisa en el check-in de un vehiculo.",
        C("codigo", "Codigo", True), C("concepto", "Concepto", True))
}

    ''' <summary>
    ''' A plain text field; unless requerido is passed as True, it is optional. SiNo stays
    ''' False, so the form shows a text box.
    ''' </summary>
    Private Shared Function C(nombre As String, etiqueta As String, Optional requerido As Boolean = False) As CampoCatalogoSimpleDTO
        Return New CampoCatalogoSimpleDTO With {.Nombre = nombre, .Etiqueta = etiqueta, .Requerido = requerido}
    End Function

    ''' <summary>
    ''' A yes/no field is never marked Requerido, since a toggle always holds a value.
    ''' </summary>
    Private Shared Function SN(nombre As String, etiqueta As String) As CampoCatalogoSimpleDTO
        Return New CampoCatalogoSimpleDTO With {.Nombre = nombre, .Etiqueta = etiqueta, .SiNo = True}
    End Function

    ''' <summary>
    ''' The ParamArray is copied into a new list that replaces the default empty Campos. When no
    ''' fields are passed, Campos is an empty list rather than Nothing.
    ''' </summary>
    Private Shared Function Cat(tabla As String, titulo As String, grupo As String, permiso As String, nota As String, ParamArray campos() As CampoCatalogoSimpleDTO) As CatalogoSimpleDTO
        Return New CatalogoSimpleDTO With {.Tabla = tabla, .Titulo = titulo, .Grupo = grupo, .Permiso = permiso, .Nota = nota, .Campos = campos.ToList()}
    End Function

    ''' <summary>
    ''' El catalogo correspondiente a la tabla, o Nothing si no es uno de los
    ''' catalogos simples — lo usa el control generico para saber si renderiza.
    ''' </summary>
    Public Shared Function DeTabla(tabla As String) As CatalogoSimpleDTO
        ' A null table is compared as an empty string, and no listed catalog has an empty
        ' table name, so null yields Nothing. The match ignores case, so "CAT_MARCAS" finds
        ' cat_marcas.
        Return Todos.FirstOrDefault(Function(catalogo) catalogo.Tabla.Equals(If(tabla, ""), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' El permiso que se exige para alta, edicion y baja de la tabla. Se reutiliza
    ''' el mismo nodo de menu que le da al usuario su acceso (asi hereda su rol);
    ''' para sis_modulos se usa el nodo sisModulos.
    ''' Nothing si no es uno de los catalogos simples.
    ''' </summary>
    Public Shared Function PermisoDeEscritura(tabla As String) As String
        If String.Equals(tabla, "sis_modulos", StringComparison.OrdinalIgnoreCase) Then Return "sisModulos"
        Dim catalogo = DeTabla(tabla)
        ' Nothing means the table is neither sis_modulos nor a listed catalog.
        Return If(catalogo Is Nothing, Nothing, catalogo.Permiso)
    End Function

End Class
