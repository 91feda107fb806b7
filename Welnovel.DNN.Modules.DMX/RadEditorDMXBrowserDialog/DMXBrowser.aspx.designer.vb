Option Strict On
Option Explicit On


Namespace RadEditorDMXBrowserDialog
Partial Public Class DMXBrowser

    '''<summary>
    '''ctlFiles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlFiles As Global.Telerik.Web.UI.RadFileExplorer
End Class
End Namespace
