#Region "Formas de Pago - Sistemas & IDs"


#End Region
