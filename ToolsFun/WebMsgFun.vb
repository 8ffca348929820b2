Imports System.Web

'網頁訊息
Public Module WebMsgFun

    '以瀏覽器 alert 顯示訊息，直接寫入目前的回應
    Public Sub Show(ByVal strMsg As String)
        ' Passing True makes the encoder add the surrounding double quotes and escape any quotes
        ' in the message.
        HttpContext.Current.Response.Write("<script>alert(" & HttpUtility.JavaScriptStringEncode(strMsg, True) & ");</script>")
    End Sub

End Module
