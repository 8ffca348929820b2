Imports System.Web
Imports System.Web.UI
Imports ToolsFun

''' <summary>
''' Page that takes identifiers from the query string, looks up the kind of the matching record,
''' maps that kind and the supplied payment numbers to a menu alias, and redirects to the menu unit
''' registered under that alias.
''' </summary>
Public Class FrmActDataProxy
    Inherits System.Web.UI.Page

    '主要Proxy to 單元
    Dim strDefAcmWordNum As String, strDefTopAcmWordNum As String
    ''' <summary>
    ''' Numeric fields are filled with Val, which yields 0 for a missing or non-numeric value. The
    ''' branch tests in GetActDataStatus therefore treat 0 as "not supplied". For example,
    ''' "acmno1=3x" gives 3.
    ''' </summary>
    Dim intDefYear As Integer, intDefAcmNo As Integer, intDefAcmNo1 As Integer = 0, intDefAcmNo2 As Integer = 0, intDefAcpPayYear As Integer, _
        intDefAcpPayNo As Integer, intDefAcpPayNo1 As Integer
    Dim strDefModFlag As String, strDefWorkStatus As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' QueryString returns Nothing for an absent key. In VB a string comparison treats Nothing
        ' as equal to "", so the check below handles missing and empty values alike.
        strDefAcmWordNum = Request.QueryString("acmWordNum")
        intDefAcmNo = Val(Request.QueryString("acmno"))
        intDefAcmNo1 = Val(Request.QueryString("acmno1"))
        intDefAcpPayNo = Val(Request.QueryString("acppayno"))
        intDefAcpPayNo1 = Val(Request.QueryString("acppayno1"))
        strDefModFlag = Request.QueryString("mod")
        strDefWorkStatus = Request.QueryString("WorkStatus")
        strDefTopAcmWordNum = Request.QueryString("acmTopWordNum")
        ' The request stops here when neither word number is given, so the lookup never runs with
        ' both identifiers empty.
        If strDefAcmWordNum = "" And strDefTopAcmWordNum = "" Then
            Response.End()
        End If

        '取得動支單資料狀態
        GetActDataStatus()
    End Sub

    ''' <summary>
    ''' Builds the query-string tail handed on to the target unit. It starts with "&amp;" because
    ''' the caller appends it after "?menuid=n". For example, acmWordNum "A1" and acmNo 5 yield
    ''' "&amp;acmYear=…&amp;acmWordNum=A1&amp;acmNo=5&amp;…&amp;acmTopWordNum=".
    ''' </summary>
    Private Function GetAllParamsTxt() As String

        Return "&acmYear=" & intDefYear & "&acmWordNum=" & strDefAcmWordNum & "&acmNo=" & intDefAcmNo & _
                   "&acmNo1=" & intDefAcmNo1 & "&acpPayYear=" & intDefAcpPayYear & _
                   "&acpPayNo=" & intDefAcpPayNo & "&acpPayNo1=" & intDefAcpPayNo1 & _
                   "&acmTopWordNum=" & strDefTopAcmWordNum
    End Function

    ''' <summary>
    ''' Resolves the target in two database reads. The first read gets the record kind, which is
    ''' turned into an alias. The second read finds the menu row whose alias contains it. The method
    ''' then redirects there, or shows a message and ends the response.
    ''' </summary>
    Private Sub GetActDataStatus()

        '能否找到顯示動支單資料的單元暨URL
        '分離到不同單元兩種條件：一為登錄業務單元，狀態無政府採購、已執行、已結案，另一種為
        '簽證作業而業務單元，狀態包含有政府採購、已執行、已結案，
        Dim strPostSql As String, strAliasName As String, strURL As String
        ' Appending "" turns a missing app setting (Nothing) into an empty string. The
        ' registration aliases below then become just the braced base text with no prefix.
        Dim strProxyInitAliasName As String = System.Configuration.ConfigurationManager.AppSettings("ProxyInitAliasName") & ""

        strPostSql = ""
        ' A top word number takes precedence. It is matched against each record's topmost
        ' identifier: acmTopWordNum, else acmSourWordNum, else acmWordNum. Single quotes are
        ' doubled so the value stays inside the SQL literal.
        If Not String.IsNullOrEmpty(strDefTopAcmWordNum) Then
            strPostSql = " Select Top 1  M.acmKidNum  As acmKidNum From actMain M " & vbCrLf & _
                         "       Where IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='" & Replace(strDefTopAcmWordNum, "'", "''") & "'" & vbCrLf
        Else
            ' Without a top word number, actMain1 is left-joined so a sub-record's kind wins over
            ' the main record's. Because IsNull(M1.acmNo1,0) is compared, acmno1=0 matches a main
            ' record that has no joined row.
            strPostSql = " Select Top 1 IsNull(M1.acmKidNum, M.acmKidNum) As acmKidNum From actMain M " & vbCrLf & _
                         "           Left Join actMain1 M1 On M.acmYear=M1.acmYear And M.acmNo =M1.acmNo " & vbCrLf & _
                         "       Where IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='" & Replace(strDefAcmWordNum, "'", "''") & "'" & vbCrLf & _
                         "               And IsNull(M1.acmNo1,0)=" & intDefAcmNo1
        End If

        Dim dt As DataTable = MsDbFun.GetDbTable(strPostSql, Nothing)
        ' No matching record means the message at the end is shown and the request stops.
        If dt.Rows.Count > 0 Then
            '針對不同的動支單之其它形態，定位到其處理單元
            If intDefAcpPayNo1 > 0 Then
                '動支暫付核銷
                Select Case LCase(dt.Rows(0).Item("acmKidNum") & "")
                    Case "", LCase("Prod"), LCase("Case"), LCase("TCase")
                        strAliasName = "{動支暫付核銷}"
                    Case LCase("Other"), LCase("TOther")
                        strAliasName = "{其他費用暫付核銷}"
                    Case LCase("Case1")
                        strAliasName = "{分局大額簽文暫付核銷}"
                End Select

            ElseIf intDefAcpPayNo > 0 Then
                '動支簽證核銷
                Select Case LCase(dt.Rows(0).Item("acmKidNum") & "")
                    Case "", LCase("Prod"), LCase("Case"), LCase("TCase")
                        strAliasName = "{動支簽證核銷}"
                    Case LCase("Other"), LCase("TOther")
                        strAliasName = "{其他費用核銷}"
                    Case LCase("Case1")
                        strAliasName = "{分局大額簽文核銷}"
                    Case LCase("Trl1")
                        strAliasName = "{國內旅費結報作業}"
                End Select
            ElseIf intDefAcmNo1 > 0 Then
                '動支簽證再簽請示
                Select Case LCase(dt.Rows(0).Item("acmKidNum") & "")
                    Case "", LCase("Prod"), LCase("Case"), LCase("TCase")
                        strAliasName = "{動支簽證再簽請示}"
                    Case LCase("Case1")
                        strAliasName = "{分局大額再簽請示}"
                End Select
            Else
                '未有業務支付，普通動支單
                Select Case LCase(dt.Rows(0).Item("acmKidNum") & "")
                    ' For a plain record, every kind except Other and TOther goes to the
                    ' registration alias, which carries the configured prefix.
                    Case LCase("Other"), LCase("TOther")
                        strAliasName = "{" & strProxyInitAliasName & "其他費用報支作業}"
                    Case Else
                        strAliasName = "{" & strProxyInitAliasName & "簽證登錄作業}"
                End Select
            End If

            ' The braces are part of the Like pattern, so a row matches only if its mnuAlias
            ' contains the whole braced alias.
            strPostSql = " Select Top 1 PK_MnuNo, mnuUrl From sysMenuBase Where mnuAlias Like '%" & strAliasName & "%'"
            dt = MsDbFun.GetDbTable(strPostSql, Nothing)
            ' An unset strAliasName is Nothing, which VB compares as equal to "". An unmatched
            ' kind therefore produces no URL even if the Like query returned a row.
            If strAliasName <> "" And dt.Rows.Count > 0 Then
                ' "~/" makes the path application-root relative, and Redirect resolves it. For
                ' example, mnuUrl "Act/Edit.aspx" with PK_MnuNo 12 gives
                ' "~/Act/Edit.aspx?menuid=12&acmYear=…".
                strURL = "~/" & dt.Rows(0).Item("mnuUrl") & "?menuid=" & dt.Rows(0).Item("PK_MnuNo") & GetAllParamsTxt()
            End If

            ' An unset strURL is Nothing, which compares as "", so that case falls to the message
            ' branch.
            If strURL <> "" Then
                ' Response.Redirect with a single argument ends the current response, so nothing
                ' after it runs on this request.
                Response.Redirect(strURL)
            Else
                WebMsgFun.Show("找不到單元可顯示該筆資料。")
                Response.End()
            End If

        Else
            WebMsgFun.Show("無法找到該筆資料，已被過濾掉。")
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' Follows the same flow as GetActDataStatus, with four differences. It only matches on the
    ''' word number. It does not recognise TCase or TOther. Its first-match Select arms route Prod
    ''' and Case to the combined aliases. It builds a "../" URL relative to the current page's
    ''' folder.
    ''' </summary>
    Private Sub GetActDataStatusV1()

        '能否找到顯示動支單資料的單元暨URL
        '分離到不同單元兩種條件：一為登錄業務單元，狀態無政府採購、已執行、已結案，另一種為
        '簽證作業而業務單元，狀態包含有政府採購、已執行、已結案，
        Dim strPostSql As String, strAliasName As String, strURL As String
        Dim strProxyInitAliasName As String = System.Configuration.ConfigurationManager.AppSettings("ProxyInitAliasName") & ""

        strPostSql = " Select Top 1 IsNull(M1.acmKidNum, M.acmKidNum) As acmKidNum From actMain M " & vbCrLf & _
                     "           Left Join actMain1 M1 On M.acmYear=M1.acmYear And M.acmNo =M1.acmNo " & vbCrLf & _
                     "       Where IsNull(IsNull(acmTopWordNum, acmSourWordNum), acmWordNum) ='" & Replace(strDefAcmWordNum, "'", "''") & "'" & vbCrLf & _
                     "               And IsNull(M1.acmNo1,0)=" & intDefAcmNo1

        Dim dt As DataTable = MsDbFun.GetDbTable(strPostSql, Nothing)
        If dt.Rows.Count > 0 Then
            '針對不同的動支單之其它形態，定位到其處理單元
            If intDefAcpPayNo1 > 0 Then
                '動支暫付核銷
                Select Case LCase(dt.Rows(0).Item("acmKidNum") & "")
                    Case "", LCase("Prod"), LCase("Case")
                        strAliasName = "{動支暫付核銷}"
                    Case LCase("Prod")
                        strAliasName = "{小額暫付核銷}"
                    Case LCase("Case")
                        strAliasName = "{簽文暫付核銷}"
                    Case LCase("Other")
                        strAliasName = "{其他費用暫付核銷}"
                    Case LCase("Case1")
                        strAliasName = "{分局大額簽文暫付核銷}"
                End Select

            ElseIf intDefAcpPayNo > 0 Then
                '動支簽證核銷
                Select Case LCase(dt.Rows(0).Item("acmKidNum") & "")
                    Case "", LCase("Prod"), LCase("Case")
                        strAliasName = "{動支簽證核銷}"
                    Case LCase("Prod")
                        strAliasName = "{小額採購核銷}"
                    Case LCase("Case")
                        strAliasName = "{簽文動支核銷}"
                    Case LCase("Other")
                        strAliasName = "{其他費用核銷}"
                    Case LCase("Case1")
                        strAliasName = "{分局大額簽文核銷}"
                    Case LCase("Trl1")
                        strAliasName = "{國內旅費結報作業}"
                End Select
            ElseIf intDefAcmNo1 > 0 Then
                '動支簽證再簽請示
                Select Case LCase(dt.Rows(0).Item("acmKidNum") & "")
                    Case "", LCase("Prod"), LCase("Case")
                        strAliasName = "{動支簽證再簽請示}"
                    Case LCase("Prod")
                        strAliasName = "{小額採購再簽請示}"
                    Case LCase("Case")
                        strAliasName = "{簽文動支再簽請示}"
                    Case LCase("Case1")
                        strAliasName = "{分局大額再簽請示}"
                End Select
            Else
                '未有業務支付，普通動支單
                Select Case LCase(dt.Rows(0).Item("acmKidNum") & "")
                    Case LCase("Other")
                        strAliasName = "{" & strProxyInitAliasName & "其他費用報支作業}"
                    Case Else
                        strAliasName = "{" & strProxyInitAliasName & "簽證登錄作業}"
                End Select
            End If

            strPostSql = " Select Top 1 PK_MnuNo, mnuUrl From sysMenuBase Where mnuAlias Like '%" & strAliasName & "%'"
            dt = MsDbFun.GetDbTable(strPostSql, Nothing)
            If strAliasName <> "" And dt.Rows.Count > 0 Then
                strURL = "../" & dt.Rows(0).Item("mnuUrl") & "?menuid=" & dt.Rows(0).Item("PK_MnuNo") & GetAllParamsTxt()
            End If

            If strURL <> "" Then
                Response.Redirect(strURL)
            Else
                WebMsgFun.Show("找不到單元可顯示該筆資料。")
                Response.End()
            End If

        Else
            WebMsgFun.Show("無法找到該筆資料，已被過濾掉。")
            Response.End()
        End If

    End Sub

End Class
