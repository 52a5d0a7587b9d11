' Plain stand-in for the commercial Telerik controls, which no registry serves: what the page's
' markup sets, no more. The page posts back in full; RadScriptManager is a plain ScriptManager.

Public Class RadScriptManager
    Inherits ScriptManager
End Class

<ParseChildren(True)>
Public Class RadAjaxManager
    Inherits Control

    Public Property AsyncPostBackTimeout As Integer
    Public ReadOnly Property AjaxSettings As New List(Of AjaxSetting)
End Class

Public Class AjaxSetting
    Public Property AjaxControlID As String
    Public ReadOnly Property UpdatedControls As New List(Of AjaxUpdatedControl)
End Class

Public Class AjaxUpdatedControl
    Public Property ControlID As String
    Public Property UpdatePanelRenderMode As String
End Class
