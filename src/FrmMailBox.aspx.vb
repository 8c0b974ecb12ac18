Imports MyCoreTools

''' <summary>
''' Page whose Init switches on the base page's authentication, session and no-cache handling, while
''' its other lifecycle handlers do nothing.
''' </summary>
Public Class FrmMailBox
    Inherits MyBasePage

    ''' <summary>
    ''' The flags are set in Init so they are already in place before the base page acts on them
    ''' later in the lifecycle.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        CheckAuthentication = True
        CheckSession = True
        AddMetaNoCache = True
    End Sub

    Private Sub Page_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete

    End Sub

    Private Sub Page_PreInit(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreInit

    End Sub

    ''' <summary>
    ''' Both branches are empty, so a postback and a first request are handled the same way.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack Then
        Else
        End If
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

    End Sub

    Private Sub Page_PreRenderComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRenderComplete

    End Sub
End Class
