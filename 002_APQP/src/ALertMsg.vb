''' <summary>
''' Shows a browser alert on the current Web Forms page by wrapping the message in a script block
''' and registering it under the key "alert" through the page's ClientScript.
''' </summary>
Public Class ALertMsg
    Dim message As String

    Function Show(ByVal message As String)
        Dim Script As String = ""
        Dim page As System.Web.UI.Page
        Dim jScript As String = ""
        ' Encoded, since the message is placed inside a single-quoted script string.
        Script = System.Web.HttpUtility.JavaScriptStringEncode(message)
        jScript = "<script type='text/javascript'>alert('" + Script + "');</script>"
        page = CType(System.Web.HttpContext.Current.CurrentHandler, System.Web.UI.Page)
        ' When there is no current handler, page is Nothing and no alert is registered.
        If page IsNot Nothing AndAlso Not page.ClientScript.IsClientScriptBlockRegistered("alert") Then
            page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "alert", jScript)
        End If
    End Function

End Class
