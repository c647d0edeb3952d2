Public Class ToolTipHelper
    ''' <summary>
    ''' Sets the tooltip up to show over the form's controls, even while the form is inactive.
    ''' </summary>
    Public Shared Sub setupToolTips(ByVal form As Form, ByVal toolTip As ToolTip)
        toolTip.Active = True
        toolTip.ShowAlways = True
        toolTip.InitialDelay = 500
        toolTip.ReshowDelay = 100
        toolTip.AutoPopDelay = 10000
    End Sub
End Class
