' Stand-in for the BunnyBear message box web control, which no package serves: alert(text)
' makes the rendered page show text in a browser alert.
Imports System.Web
Imports System.Web.UI
Public Class msgBox
    Inherits System.Web.UI.WebControls.WebControl

    Private message As String

    Public Sub alert(ByVal text As String)
        message = text
    End Sub

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        If message IsNot Nothing Then
            writer.Write("<script type=""text/javascript"">alert(" & HttpUtility.JavaScriptStringEncode(message, True) & ");</script>")
        End If
    End Sub
End Class
