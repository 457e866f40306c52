Partial Class BasculaServidorForm

    Private ReadOnly cboPuerto As New ComboBox()
    Private ReadOnly cboBaudRate As New ComboBox()
    Private ReadOnly cboProtocolo As New ComboBox()
    Private ReadOnly cboCaja As New ComboBox()
    Private ReadOnly lblPeso As New Label()
    Private ReadOnly lblEstado As New Label()
    Private ReadOnly lblRuta As New Label()

End Class
