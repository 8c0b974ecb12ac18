' Host compatibility for Mono's System.Web (IIS's place on this machine): Mono hands a row's Delete
' command to GridView.DeleteRow with the button's CommandArgument as the row index, which fails for a
' grid bound without a data source control. ASP.NET on IIS raises RowCommand and then RowDeleting
' for that row; this does the same. Web.config maps every asp:GridView to it.
Public Class RowDeleteGridView
    Inherits GridView

    Protected Overrides Function OnBubbleEvent(source As Object, e As EventArgs) As Boolean
        Dim args As GridViewCommandEventArgs = TryCast(e, GridViewCommandEventArgs)
        Dim row As GridViewRow = If(args Is Nothing, Nothing, TryCast(CType(args.CommandSource, System.Web.UI.Control).NamingContainer, GridViewRow))
        If row Is Nothing OrElse args.CommandName <> "Delete" OrElse DataSourceID <> "" Then Return MyBase.OnBubbleEvent(source, e)
        OnRowCommand(args)
        OnRowDeleting(New GridViewDeleteEventArgs(row.RowIndex))
        Return True
    End Function
End Class
