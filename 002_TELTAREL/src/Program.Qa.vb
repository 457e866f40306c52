' Los recorridos de QA (--qa-*): completa el gancho EjecutarRecorrido de Program.vb.
Partial Module Program

    Private Sub EjecutarRecorrido(args As String(), ByRef codigo As Integer)
        codigo = QaRecorrido.Ejecutar(args)
    End Sub

End Module
