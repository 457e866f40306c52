Partial Class ReporteIncidenciasTraspasoForm

End Class
