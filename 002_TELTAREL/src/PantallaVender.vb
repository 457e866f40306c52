Imports System.Windows.Forms

Public Module modBusquedaDinamica
    ''' <summary>Engancha la caja de busqueda de un catalogo a su grid: al
    ''' escribir se llama a <paramref name="buscar"/> y la flecha abajo del
    ''' teclado pasa el foco al grid y selecciona su renglon actual (el
    ''' primero si no hay ninguno), que es como se recorre el catalogo con
    ''' el teclado.</summary>
    Public Sub Vincular(caja As TextBox, grid As DataGridView, buscar As Action)
        ' Runs on every text change, including ones made by code, with no delay between
        ' keystrokes.
        AddHandler caja.TextChanged, Sub(a0, a1) buscar.Invoke()
        AddHandler caja.KeyDown, Sub(sender, e)
                                     If e.KeyCode = Keys.Down Then
                                         ' Keeps the Down key from also reaching the TextBox.
                                         e.SuppressKeyPress = True
                                         IrAlGrid(grid)
                                     End If
                                 End Sub
    End Sub


    Private Sub IrAlGrid(grid As DataGridView)
        ' With an empty grid, focus stays in the search box.
        If grid.Rows.Count = 0 Then Return
        grid.Focus()
        If grid.CurrentCell Is Nothing Then grid.CurrentCell = grid.Rows(0).Cells(0)
        ' Selects the current row, which is the first row when no cell was current.
        grid.Rows(grid.CurrentCell.RowIndex).Selected = True
    End Sub
End Module


''' <summary>
''' Boton de "alta rapida" que se engancha a un ComboBox de catalogo, para
''' que un registro se pueda dar de alta sin salir del formulario que lo
''' llama. Si el permiso no esta licenciado el boton se oculta; sin el
''' permiso, el formulario se abre en modo alta (ActivarModoAlta) si lo
''' admite, o se avisa que hace falta el permiso.
''' </summary>
Public Module modAltaRapidaCombo
    ''' <summary>Crea el boton "+" chico para colgarlo a un combo.</summary>
    Public Function CrearBotonAltaRapida(Optional textoAyuda As String = "Agregar nuevo") As Button
        Dim boton As New Button With {.Text = "+"}
        ' Keeps the button's font family and only sets size 10 and bold.
        boton.Font = New Drawing.Font(boton.Font.FontFamily, 10, Drawing.FontStyle.Bold)
        ' Tabbing skips the button, so focus goes from the combo straight to the next field.
        boton.TabStop = False
        Dim ayuda As New ToolTip()
        ayuda.SetToolTip(boton, textoAyuda)
        Return boton
    End Function


    ''' <summary>Agrega el boton al mismo contenedor del combo de
    ''' catalogo.</summary>
    Public Sub AgregarJuntoA(boton As Control, combo As Control)
        ' The combo must already be in a container. The button is added there but not positioned.
        combo.Parent.Controls.Add(boton)
    End Sub


    ''' <summary>El alta rapida de un combo de catalogo.
    ''' <paramref name="crearFormulario"/> entrega el formulario dentro de
    ''' una funcion (para que se cree al dar clic, no al enganchar el
    ''' boton). Al guardar, el combo se recarga y queda seleccionado el
    ''' registro nuevo.</summary>
    Public Sub VincularAltaRapida(boton As Button, combo As ComboBox, permiso As String,
                                  crearFormulario As Func(Of Form), recargarCombo As Action)
        ' The reloaded combo must use the record id as its value for the new record to end up
        ' selected.
        VincularAltaRapida(boton, permiso, crearFormulario, recargarCombo,
                           Sub(id) combo.SelectedValue = id)
    End Sub


    ''' <summary>Version generica del alta rapida. Al dar clic abre el
    ''' formulario de forma modal y despues llama a
    ''' <paramref name="recargarCombo"/>; <paramref name="alGuardar"/>
    ''' recibe el id del registro recien dado de alta
    ''' (IFormAltaRapida.IdGuardado) cuando es mayor que cero.</summary>
    Public Sub VincularAltaRapida(boton As Button, permiso As String,
                                  crearFormulario As Func(Of Form), recargarCombo As Action,
                                  alGuardar As Action(Of Integer))
        ' Licensing is checked once, at wiring time. If the permission is unlicensed, the button
        ' stays hidden for the life of the form.
        If Not MenuCatalogo.PermisoLicenciado(permiso, "") Then
            boton.Visible = False
            Return
        End If
        ' The permission is also read only once, so later changes in the session do not affect
        ' this button.
        Dim conPermisoAlta = Sesion.TienePermiso(permiso)
        AddHandler boton.Click, Sub(sender, e)
                                    Try
                                        ' A new form is created on every click and disposed when
                                        ' the dialog closes.
                                        Using frm = crearFormulario()
                                            If Not conPermisoAlta Then
                                                Dim conModoAlta = TryCast(frm, IFormModoAlta)
                                                If conModoAlta Is Nothing Then
                                                    MessageBox.Show("Para dar de alta aqui hace falta el permiso de este catalogo. Pideselo a tu administrador.",
                                                                    "Alta rapida", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                    ' Leaves only the click handler. Using disposes the
                                                    ' form without it ever being shown.
                                                    Return
                                                End If
                                                conModoAlta.ActivarModoAlta()
                                            End If
                                            frm.ShowDialog()
                                            ' The combo is reloaded after any close, including a
                                            ' cancel.
                                            recargarCombo()
                                            Dim guardado = TryCast(frm, IFormAltaRapida)
                                            ' An IdGuardado of zero or less means nothing was
                                            ' saved, so the selection is left as the reload set
                                            ' it.
                                            If guardado IsNot Nothing AndAlso guardado.IdGuardado > 0 Then alGuardar(guardado.IdGuardado)
                                        End Using
                                    Catch ex As Exception
                                        MessageBox.Show("Error al dar de alta: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    End Try
                                End Sub
    End Sub
End Module
