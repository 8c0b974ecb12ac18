' Stand-in for the CKEditor.NET server control (not served on NuGet): a multi-line text box
' with the members FrmEMail.aspx uses. It edits the mail content as plain HTML text.
Namespace CKEditor.NET

    Public Class CKEditorControl
        Inherits TextBox

        Public Property ToolbarStartupExpanded As Boolean = True
        Public Property ToolbarCanCollapse As Boolean = True

        Public Sub New()
            TextMode = TextBoxMode.MultiLine
        End Sub
    End Class

End Namespace
