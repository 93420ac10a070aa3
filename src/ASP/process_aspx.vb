Imports System.Web
Imports System.Web.UI
Imports System.Text.RegularExpressions

Namespace ASP
    ''' <summary>
    ''' Page class for the process.aspx address, inheriting from AlmeRia, whose members are called
    ''' from RenderPage.
    ''' </summary>
    Public Class process_aspx
        Inherits AlmeRia

        Public Sub New()
            AppRelativeVirtualPath = "~/process.aspx"
        End Sub

        ''' <summary>
        ''' Culture is set before the render delegate is installed, so whichever handler RenderPage
        ''' picks runs with the request culture already in place.
        ''' </summary>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            InitializeCulture()
            SetRenderMethodDelegate(AddressOf RenderPage)
            ' ValidateInput turns on request validation for the query string, form and cookie
            ' collections, so any handler that reads them gets that check.
            Request.ValidateInput()
        End Sub

        Private Sub RenderPage(writer As HtmlTextWriter, container As Control)
            Response.Cache.SetCacheability(HttpCacheability.NoCache)
            Response.Cache.SetNoStore()
            ' Segments(1) is the first path part with its trailing slash, so "/rnlapi/?x" gives
            ' "rnlapi/", while "/rnlapi" gives "rnlapi", which matches no API branch and goes to
            ' the sign-in branch.
            Dim Segment As String = Request.Url.Segments(1)
            If Segment = "api/" OrElse Segment = "queryapi/" Then
                CommonConfig("API")
            ElseIf Segment = "rnlapi/" Then
                JSONRNLAPI()
            ElseIf Segment = "regexrangeapi/" Then
                JSONRegexRangeAPI()
            ElseIf Segment = "healthcheck/" Then
                Response.Write("ASPX services functional")
                Response.End()
            Else
                Dim UserID As String = Request("UserID")
                ' In Visual Basic a Nothing string equals "", so a missing UserID and an empty one
                ' both reach this branch.
                If UserID = "" Or UserID Is Nothing Then
                    Response.Write("<P>You are not logged in with a Microsoft account.</P><P>If you do not see the <img id='signin' src='signin.png' alt='Sign in'> button at the top-right of the screen, add both <strong>js.live.net</strong> and <strong>live.com</strong> to your Trusted Sites Internet zone.</P><BR><P>If you are still having issues, please try logging in from a desktop/laptop or try another browser.</P>")
                    Response.End()
                ElseIf Not Regex.IsMatch(UserID, "^([a-f0-9]){16}$") Then
                    Response.Write("<P>You are not logged in with a valid Microsoft account.</P>")
                    Response.End()
                End If
                ' Reached only with a valid UserID, because Response.End stops the request in both
                ' failing branches.
                CommonConfig("Web")
            End If
        End Sub
    End Class
End Namespace
