Partial Class VentaForm
    Inherits System.Windows.Forms.Form

    Private NotInheritable Class ToqueFueraDe
        Implements IMessageFilter

        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_POINTERDOWN As Integer = &H246

        Private ReadOnly _ventana As Form
        Private ReadOnly _propios As Control()
        Private ReadOnly _teclado As Control

        Public Sub New(ventana As Form, teclado As Control, ParamArray propios As Control())
            _ventana = ventana
            _propios = propios
            _teclado = teclado
        End Sub

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            If m.Msg <> WM_LBUTTONDOWN AndAlso m.Msg <> WM_POINTERDOWN Then Return False
            If Not _teclado.Visible Then Return False

            Dim tocado As Control = Control.FromChildHandle(m.HWnd)
            If tocado Is Nothing OrElse tocado.FindForm() IsNot _ventana Then Return False

            If _propios.Contains(tocado) OrElse tocado Is _teclado OrElse _teclado.Contains(tocado) Then Return False

            _teclado.Visible = False
            Return False
        End Function
    End Class
End Class
