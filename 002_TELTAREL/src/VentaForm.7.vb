Imports System.ComponentModel
Imports System.Data
Imports System.Windows.Forms

Partial Public Class VentaForm
    Inherits System.Windows.Forms.Form
    Implements IVentaConTickets

    ' --- Cabecera ---

	''' <summary>
	''' Cierra el teclado en pantalla al tocar cualquier control de la ventana que no sea
	''' el propio teclado ni uno de los controles propios indicados.
	''' </summary>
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
			' Mouse presses and touch pointer-down are both handled.
			If m.Msg <> WM_LBUTTONDOWN AndAlso m.Msg <> WM_POINTERDOWN Then
				Return False
			End If
			If Not _teclado.Visible Then
				Return False
			End If
			Dim tocado As Control = Control.FromChildHandle(m.HWnd)
			' Taps on windows that aren't WinForms controls, or on other forms, leave the keyboard
			' open.
			If tocado Is Nothing OrElse tocado.FindForm() IsNot _ventana Then
				Return False
			End If
			' The keyboard's child controls count as inside it. Listed controls match only
			' themselves, not their children.
			If _propios.Contains(tocado) OrElse tocado Is _teclado OrElse _teclado.Contains(tocado) Then
				Return False
			End If
			_teclado.Visible = False
			' Always returns False, so the tap still reaches the control that was touched. The
			' filter only hides the keyboard.
			Return False
		End Function
	End Class

End Class
