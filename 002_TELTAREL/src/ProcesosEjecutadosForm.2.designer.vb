Partial Class ProcesosEjecutadosForm
    Inherits System.Windows.Forms.Form


End Class
