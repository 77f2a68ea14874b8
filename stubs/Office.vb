' Stand-in for Office's Microsoft.Office.Core (office.dll), which no registry here serves:
' only the members that c_SendMail calls. Outlook hands these in at run time.
Namespace Global.Microsoft.Office.Core

    Public Interface CommandBarControl
        ReadOnly Property Caption As String
        Sub Execute()
    End Interface

    Public Interface CommandBarPopup
        Inherits CommandBarControl
        ReadOnly Property Controls As IEnumerable
    End Interface

    Public Interface CommandBars
        Function FindControl(Type As Object, Id As Object, Tag As Object, Visible As Object) As CommandBarControl
    End Interface

End Namespace
