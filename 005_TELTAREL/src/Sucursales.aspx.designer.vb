Partial Public Class Sucursales

    '''<summary>
    '''hdnID control.
    '''</summary>
    Protected WithEvents hdnID As Global.System.Web.UI.WebControls.HiddenField
End Class
