' Provides a small modal dialog for choosing a target company and a new code, used when a record
' is duplicated. Aceptar returns OK only after both values pass their checks, and the caller then
' reads EmpresaSeleccionadaId and CodigoNuevo.
Imports System.Windows.Forms

Public Class SeleccionarEmpresaForm
    Inherits Form

    Private ReadOnly selEmpresa As New SelectorEmpresa(False)
    Private ReadOnly txtCodigo As New TextBox

    Public ReadOnly Property EmpresaSeleccionadaId As Integer
        Get
            ' A value of zero or less means no company is chosen, and Aceptar rejects it.
            Return selEmpresa.EmpresaId
        End Get
    End Property

    Public ReadOnly Property CodigoNuevo As String
        Get
            ' The trimmed text is both the value Aceptar checks and the value the caller receives.
            Return txtCodigo.Text.Trim()
        End Get
    End Property

    Public Sub New(titulo As String, codigoSugerido As String)
        Me.Text = titulo
        Me.Width = 480
        Me.Height = 190
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        Construir()
        ' The suggested code is filled in after the controls exist, so the user can accept it or
        ' edit it.
        txtCodigo.Text = codigoSugerido
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        selEmpresa.Colocar(Me, Me, "Empresa destino", 20, 25, 280, 110)
        UiHelpers.AgregarCampo(Me, "Codigo nuevo", 20, 62, txtCodigo, 280, 24, 110, Nothing)

        Dim btnAceptar As New Button() With {.Text = "Duplicar", .Left = 130, .Top = 110, .Width = 100}
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 240, .Top = 110, .Width = 100}
        Controls.AddRange({btnAceptar, btnCancelar})
        AddHandler btnAceptar.Click, AddressOf Aceptar
        ' Closing without setting DialogResult makes the modal dialog return Cancel.
        AddHandler btnCancelar.Click, Sub() Close()
        ' Pressing Enter runs the same validation as the Duplicar button.
        Me.AcceptButton = btnAceptar
    End Sub

    Private Sub Aceptar(sender As Object, e As EventArgs)
        ' Each failed check shows a warning and leaves the dialog open for correction.
        If EmpresaSeleccionadaId <= 0 Then
            MessageBox.Show("Selecciona la empresa destino.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If String.IsNullOrWhiteSpace(CodigoNuevo) Then
            MessageBox.Show("Captura el codigo del registro nuevo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
