''' <summary>
''' Borrador de una captura de documento: mientras el grid tiene renglones se guarda solo en el
''' servidor (POST /api/borradores, sis_documentos_borrador) unos segundos despues del ultimo cambio,
''' y se descarta cuando el grid queda vacio (el documento se guardo o se limpio). RetomarBorradorForm
''' lista lo guardado.
''' </summary>
Public NotInheritable Class BorradorDocumento

    ''' <param name="tipo">Codigo del tipo de documento que se captura.</param>
    ''' <param name="titulo">Texto para reconocer la captura (el cliente o proveedor).</param>
    ''' <param name="cabecera">Datos de la cabecera a guardar como JSON; Nothing guarda {}.</param>
    ''' <param name="total">Total de la captura; Nothing lo deja en 0.</param>
    ''' <param name="sucursal">Sucursal de la captura; Nothing toma la principal.</param>
    Public Shared Sub Vincular(ventana As Form, grid As DataGridView, tipo As Func(Of String), titulo As Func(Of String),
                        cabecera As Func(Of Object), total As Func(Of Decimal), sucursal As Func(Of Integer?))
        Dim borradorId As Long? = Nothing
        Dim reloj As New Timer With {.Interval = 4000}
        Dim guardar = Sub()
                          reloj.Stop()
                          Dim codigo = tipo()
                          If String.IsNullOrWhiteSpace(codigo) Then Return
                          Dim tabla = TryCast(grid.DataSource, DataTable)
                          Dim filas = If(tabla Is Nothing, New List(Of DataRow)(), tabla.Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted).ToList())
                          Try
                              If filas.Count = 0 Then
                                  If borradorId.HasValue Then ClienteApi.ApiPost(Of Object)("/api/borradores/descartar", New BorradorAccionRequestDTO With {.Id = borradorId.Value})
                                  borradorId = Nothing
                                  Return
                              End If
                              Dim renglones = filas.Select(Function(r) tabla.Columns.Cast(Of DataColumn)().
                                  Where(Function(c) c.DataType.IsPrimitive OrElse c.DataType Is GetType(String) OrElse c.DataType Is GetType(Decimal) OrElse c.DataType Is GetType(Date)).
                                  ToDictionary(Function(c) c.ColumnName, Function(c) If(IsDBNull(r(c)), Nothing, r(c)))).ToList()
                              Dim req As New BorradoresDocumentoPos.GuardarBorradorRequestDTO With {
                                  .Id = borradorId, .TipoDocumentoCodigo = codigo, .UsuarioId = Sesion.UsuarioActualID,
                                  .SucursalId = If(sucursal Is Nothing, Sesion.SucursalPrincipalID, sucursal()),
                                  .Titulo = If(titulo(), ""), .Total = If(total Is Nothing, 0D, total()), .RenglonesCuenta = filas.Count,
                                  .CabeceraJson = If(cabecera Is Nothing, "{}", System.Text.Json.JsonSerializer.Serialize(cabecera())),
                                  .RenglonesJson = System.Text.Json.JsonSerializer.Serialize(renglones)}
                              borradorId = ClienteApi.ApiPost(Of BorradorIdResponseDTO)("/api/borradores", req).Id
                          Catch
                              ' Sin servidor no hay borrador; la captura sigue en pantalla.
                          End Try
                      End Sub
        AddHandler reloj.Tick, Sub() guardar()
        Dim cambio = Sub()
                         reloj.Stop()
                         reloj.Start()
                     End Sub
        AddHandler grid.RowsAdded, Sub() cambio()
        AddHandler grid.RowsRemoved, Sub() cambio()
        AddHandler grid.CellValueChanged, Sub() cambio()
        AddHandler grid.DataSourceChanged, Sub() cambio()
        AddHandler ventana.FormClosed, Sub()
                                           If reloj.Enabled Then guardar()
                                           reloj.Dispose()
                                       End Sub
    End Sub

End Class
