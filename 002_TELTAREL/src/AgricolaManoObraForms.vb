''' <summary>Catálogo de asistencias agrícolas (mano de obra de asistencia).</summary>
Public Class AsistenciasAgricolaForm : Inherits ManoObraAgricolaForm
    Public Sub New()
        ' Both catalogues share the base form and differ only in this kind string.
        MyBase.New("ASISTENCIA")
    End Sub
End Class

''' <summary>Catálogo de destajos agrícolas (labores pagadas por unidad).</summary>
Public Class DestajosAgricolaForm : Inherits ManoObraAgricolaForm
    Public Sub New()
        MyBase.New("DESTAJO")
    End Sub
End Class
