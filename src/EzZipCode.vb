' Renders an address entry form whose postal code or address fields are looked up in an Access
' ZIPCODE table and filled in on postback. Buttons and the town dropdown post back through
' __doPostBack with SEL, CLR or ADRS3LB. RaisePostBackEvent stores that argument in strSTATUS, and
' for SEL, PostBack_SEL queries the table, sets the v* fields and may change strSTATUS to SEL-A or
' SEL-B. Render then uses strSTATUS to decide which fields to reread from the posted form, writes
' the HTML and resets strSTATUS. The lookup result reaches Render through the session key ZIPTBL,
' which OnInit removes on every request.
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Mail
Imports System.Collections
Imports System.Data.OleDb
Imports System.Data.SqlClient

<DefaultProperty("Text"), ToolboxData("<{0}:EzZipCode runat=server></{0}:EzZipCode>")> _
Public Class EzZipCode
    Inherits System.Web.UI.WebControls.WebControl
    Implements System.Web.UI.IPostBackDataHandler
    Implements System.Web.UI.IPostBackEventHandler

#Region "公開プロパティ定義"

    ''' <summary>
    ''' Raised after a SEL lookup and after CLR, but not when a town is picked from the dropdown.
    ''' </summary>
    Public Event ButtonClicked As EventHandler

    '----------------------------------------------------------------------------
    '''<summary>
    '''プロパティ：［readonly］EzZipCodeのVersionを返します
    '''</summary>
    <Category("Appearance"), _
       DefaultValue(""), _
       Bindable(True)> _
    Public ReadOnly Property Version() As String
        Get
            Version = strVersion
        End Get
    End Property

    '----------------------------------------------------------------------------
    '''<summary>
    '''プロパティ：郵便番号（郵便番号1）を取得・設定します
    '''</summary>
    <Category("Appearance"), _
       DefaultValue(""), _
       Bindable(True)> _
    Public Property ZipCode1() As String
        Get
            ' Reads session key ZIP1, which OnInit removes at the start of each request. It
            ' therefore returns Nothing unless this setter or Clear ran earlier in the same
            ' request. Text typed into the form is never copied here.
            Return Page.Session("ZIP1")
        End Get
        Set(ByVal Value As String)
            ' Also sets the field Render prints. If strSTATUS later makes Render reread ZIP1 from
            ' the form (the "", SEL, SEL-A and ADRS3LB cases), the posted value replaces this one.
            Page.Session("ZIP1") = Value
            vZIPCODE1 = Value
        End Set
    End Property

    '----------------------------------------------------------------------------
    '''<summary>
    '''プロパティ：郵便番号（郵便番号2）を取得・設定します
    '''</summary>
    <Category("Appearance"), _
       DefaultValue(""), _
       Bindable(True)> _
    Public Property ZipCode2() As String
        Get
            Return Page.Session("ZIP2")
        End Get
        Set(ByVal Value As String)
            Page.Session("ZIP2") = Value
            vZIPCODE2 = Value
        End Set
    End Property

    '----------------------------------------------------------------------------
    '''<summary>
    '''プロパティ：住所１（都道府県）を取得・設定します
    '''</summary>
    <DefaultValue(""), _
       Category("Appearance"), _
       Bindable(True)> _
    Public Property Address1() As String
        Get
            ' Same session-plus-field pairing as ZipCode1, under key ADRS1. Render prints vADRS1
            ' in the 都道府県 box.
            Return Page.Session("ADRS1")
        End Get
        Set(ByVal Value As String)
            Page.Session("ADRS1") = Value
            vADRS1 = Value
        End Set
    End Property

    '----------------------------------------------------------------------------
    '''<summary>
    '''プロパティ：住所２（市区町村）を取得・設定します
    '''</summary>
    <DefaultValue(""), _
       Category("Appearance"), _
       Bindable(True)> _
    Public Property Address2() As String
        Get
            Return Page.Session("ADRS2")
        End Get
        Set(ByVal Value As String)
            Page.Session("ADRS2") = Value
            vADRS2 = Value
        End Set
    End Property

    '----------------------------------------------------------------------------
    '''<summary>
    '''プロパティ：住所３（町域）を取得・設定します
    '''</summary>
    <DefaultValue(""), _
       Category("Appearance"), _
       Bindable(True)> _
    Public Property Address3() As String
        Get
            Return Page.Session("ADRS3")
        End Get
        Set(ByVal Value As String)
            Page.Session("ADRS3") = Value
            vADRS3 = Value
        End Set
    End Property

    '----------------------------------------------------------------------------
    '''<summary>
    '''プロパティ：住所４（番地・建物）を取得・設定します
    '''</summary>
    <DefaultValue(""), _
       Category("Appearance"), _
       Bindable(True)> _
    Public Property Address4() As String
        Get
            Return Page.Session("ADRS4")
        End Get
        Set(ByVal Value As String)
            Page.Session("ADRS4") = Value
            vADRS4 = Value
        End Set
    End Property
#End Region

#Region "レンダリング処理"

    ''' <summary>
    ''' Builds the whole control as one HTML string from the v* fields, not from the session-backed
    ''' properties.
    ''' </summary>
    Protected Overloads Overrides Sub Render(ByVal output As HtmlTextWriter)
        Dim strWK As String
        Dim i As Integer
        Dim tbl As New DataTable


        ' GetPostBackEventReference makes the page emit the __doPostBack script that the buttons
        ' and dropdown below call. Its return value is not used.
        Try
            'Web Controlのコード生成
            Page.GetPostBackEventReference(Me, "A")


            '初期ロード時の処理だけ
            If Page.Request.Params.Count = 0 Then
                ' For a request with no parameters, only the control's ID is written and none of
                ' the form.
                strRtnData = Me.ID
                output.Write(strRtnData)
                Exit Sub
            End If

            ' Which fields are reread from the posted form depends on what RaisePostBackEvent and
            ' PostBack_SEL left in strSTATUS. Values those methods set are kept only where the
            ' case does not overwrite them.
            Select Case strSTATUS
                ' After a SEL lookup with no usable match, the status is still SEL. These reads
                ' then replace the ADRS1 and ADRS2 values PostBack_SEL cleared with what was
                ' posted.
                Case "", "SEL"
                    vZIPCODE1 = Page.Request.Params("ZIP1")
                    vZIPCODE2 = Page.Request.Params("ZIP2")
                    vADRS1 = Page.Request.Params("ADRS1")
                    vADRS2 = Page.Request.Params("ADRS2")
                    vADRS3 = Page.Request.Params("ADRS3")
                    vADRS4 = Page.Request.Params("ADRS4")
                    vADRS3LB = Page.Request.Params("ADRS3LB")
                    ' Fields missing from the post come back as Nothing and are turned into empty
                    ' strings.
                    If IsNothing(vZIPCODE1) Then vZIPCODE1 = ""
                    If IsNothing(vZIPCODE2) Then vZIPCODE2 = ""
                    If IsNothing(vADRS1) Then vADRS1 = ""
                    If IsNothing(vADRS2) Then vADRS2 = ""
                    If IsNothing(vADRS3) Then vADRS3 = ""
                    If IsNothing(vADRS4) Then vADRS4 = ""
                ' A postal code match keeps ADRS1 and ADRS2 from the lookup. ADRS3 was just
                ' cleared by RaisePostBackEvent, so the row-count branch below decides it.
                Case "SEL-A"
                    vZIPCODE1 = Page.Request.Params("ZIP1")
                    vZIPCODE2 = Page.Request.Params("ZIP2")
                    If IsNothing(vZIPCODE1) Then vZIPCODE1 = ""
                    If IsNothing(vZIPCODE2) Then vZIPCODE2 = ""
                ' An address match or Clear already set the fields, so nothing is reread from the
                ' form.
                Case "SEL-B"
                ' A dropdown change takes the town from the selected option. The options carry no
                ' value attribute, so their text is what gets posted.
                Case "ADRS3LB"
                    vZIPCODE1 = Page.Request.Params("ZIP1")
                    vZIPCODE2 = Page.Request.Params("ZIP2")
                    vADRS1 = Page.Request.Params("ADRS1")
                    vADRS2 = Page.Request.Params("ADRS2")
                    vADRS3 = Page.Request.Params("ADRS3LB")
                    If IsNothing(vZIPCODE1) Then vZIPCODE1 = ""
                    If IsNothing(vZIPCODE2) Then vZIPCODE2 = ""
                    If IsNothing(vADRS1) Then vADRS1 = ""
                    If IsNothing(vADRS2) Then vADRS2 = ""
                Case "CLR"
                    vZIPCODE1 = ""
                    vZIPCODE2 = ""
                    vADRS1 = ""
                    vADRS2 = ""
                    vADRS3 = ""
                    vADRS4 = ""
            End Select
            ' When ZIPTBL is absent from the session, tbl stays the empty DataTable created above
            ' and takes the zero-row branch below.
            strSTATUS = ""
            'SESSIONに保管してある住所情報を取り出す
            If IsNothing(Page.Session("ZIPTBL")) = False Then tbl = Page.Session("ZIPTBL")

            '描画文字列作成
            strWK = vbCrLf & "<!-- EzZipCode   //-->" & vbCrLf
            ' The input names ZIP1, ZIP2 and ADRS1–ADRS4 are the keys that Render and PostBack_SEL
            ' read back from Request.Params.
            strWK = strWK & "<table class=""EzZIP"" border=0 cellspacing=""1"">" & vbCrLf
            strWK = strWK & "<tr class=""EzZIP_TR""><td width=""80"" class=""EzZIP_C1"">郵便番号</td><td class=""EzZIP_C2"">" & "〒&nbsp;" & vbCrLf
            ' Every printed value goes through HtmlText, so quotes or angle brackets in posted
            ' text cannot end the value attribute early.
            strWK = strWK + "<input type=""text"" style=""width: 40px;"" name=""ZIP1"" value=""" & HtmlText(vZIPCODE1) & """>&nbsp;－&nbsp;" & vbCrLf
            strWK = strWK + "<input type=""text"" style=""width: 40px;"" name=""ZIP2"" value=""" & HtmlText(vZIPCODE2) & """>&nbsp;" & vbCrLf
            ' Both buttons post back with this control's ID as target, so ASP.NET passes SEL or
            ' CLR to RaisePostBackEvent.
            strWK = strWK & "<input type=""button"" style=""width: 40px;"" name=""PostBtn"" value=""検索"" OnClick=""jscript:__doPostBack('" & Me.ID & "','SEL')"">&nbsp;" & vbCrLf
            strWK = strWK & "<input type=""button"" style=""width: 40px;"" name=""PostClr"" value=""クリア"" OnClick=""jscript:__doPostBack('" & Me.ID & "','CLR')"">" & vbCrLf
            strWK = strWK & "</td></tr>" & vbCrLf
            strWK = strWK + "<tr class=""EzZIP_TR""><td class=""EzZIP_C1"">都道府県</td><td class=""EzZIP_C2""><input type=""text"" style=""width: 80px;"" name=""ADRS1"" value=""" & HtmlText(vADRS1) & """></td></tr>" & vbCrLf
            strWK = strWK + "<tr class=""EzZIP_TR""><td class=""EzZIP_C1"">市区町村</td><td class=""EzZIP_C2""><input type=""text"" style=""width: 95%;"" name=""ADRS2"" value=""" & HtmlText(vADRS2) & """></td></tr>" & vbCrLf
            '町域をプルダウンにする
            If IsNothing(tbl) = True Then
                strWK = strWK + "<tr class=""EzZIP_TR""><td class=""EzZIP_C1"">住所１</td><td class=""EzZIP_C2""><input type=""text"" style=""width: 95%;"" name=""ADRS3"" value=""" & HtmlText(vADRS3) & """></td></tr>" & vbCrLf
                strWK = strWK & "<script language='JavaScript'>document.getElementById('ZIP1').focus(); </script>"
            Else
                ' With 0 rows a plain text box shows the current ADRS3. With exactly 1 row the
                ' town comes from that row. With more rows a dropdown is shown, but only while
                ' ADRS3 is empty.
                Select Case tbl.Rows.Count
                    Case 0
                        strWK = strWK + "<tr class=""EzZIP_TR""><td class=""EzZIP_C1"">住所１</td><td class=""EzZIP_C2""><input type=""text"" style=""width: 95%;"" name=""ADRS3"" value=""" & HtmlText(vADRS3) & """></td></tr>" & vbCrLf
                    Case 1
                        ' Overwrites any typed town with the single match. Focus then moves to the
                        ' ADRS3 box.
                        vADRS3 = tbl.Rows(0).Item("ADRS3")
                        strWK = strWK + "<tr class=""EzZIP_TR""><td class=""EzZIP_C1"">住所１</td><td class=""EzZIP_C2""><input type=""text"" style=""width: 95%;"" name=""ADRS3"" value=""" & HtmlText(vADRS3) & """></td></tr>" & vbCrLf
                        strWK = strWK & "<script language='JavaScript'>document.getElementsByName('ADRS3')[0].focus(); </script>"
                    ' Example: postal code 123-4567 matches 3 rows, giving SEL-A with ADRS3
                    ' cleared. The dropdown then shows the prompt plus 3 towns. Picking one posts
                    ' ADRS3LB, and on that request OnInit has removed ZIPTBL, so the zero-row
                    ' branch shows the picked town in a text box.
                    Case Else
                        If vADRS3 = "" Then
                            strWK = strWK & "<tr class=""EzZIP_TR""><td class=""EzZIP_C1"">住所１</td><td class=""EzZIP_C2"">" & vbCrLf
                            ' Changing the selection posts back ADRS3LB at once; no button is
                            ' needed.
                            strWK = strWK + "<select style=""width: 95%;"" name=""ADRS3LB"" OnChange=""jscript:__doPostBack('" & Me.ID & "','ADRS3LB')"">"
                            strWK = strWK & "<option>== 下から選んでください ==</option>" & vbCrLf
                            For i = 0 To tbl.Rows.Count - 1
                                strWK = strWK & "<option>" & HtmlText(tbl.Rows(i).Item("ADRS3")) & "</option>" & vbCrLf
                            Next
                            strWK = strWK & "</select>"
                            strWK = strWK & "</td></tr>" & vbCrLf
                        Else
                            strWK = strWK + "<tr class=""EzZIP_TR""><td class=""EzZIP_C1"">住所１</td><td class=""EzZIP_C2""><input type=""text"" style=""width: 95%;"" name=""ADRS3"" value=""" & HtmlText(vADRS3) & """></td></tr>" & vbCrLf
                        End If
                End Select
            End If
            strWK = strWK + "<tr class=""EzZIP_TR""><td class=""EzZIP_C1"">住所２</td><td class=""EzZIP_C2""><TEXTAREA style=""WIDTH: 95%;"" rows=""3"" name=""ADRS4"">" & HtmlText(vADRS4) & "</TEXTAREA></td></tr>" & vbCrLf
            strWK = strWK & "</table>"
            ' strRtnData holds the same string that is written to output.
            strRtnData = strWK

            output.Write(strRtnData)
        Catch ex As Exception
            Err.Raise(Err.Number, ex.Source, ex.ToString)
        End Try
    End Sub

    '----------------------------------------------------------------------------
    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements System.Web.UI.IPostBackEventHandler.RaisePostBackEvent
        ' The status is set before dispatch, so PostBack_SEL and Clear can replace it before
        ' Render reads it.
        Try
            strSTATUS = eventArgument

            Select Case eventArgument
                Case "SEL"
                    Call PostBack_SEL()
                    ' ADRS3 is emptied after every lookup so Render's row-count branch decides it.
                    ' For SEL-B the town is refilled from the same single row by Case 1.
                    vADRS3 = ""
                    RaiseEvent ButtonClicked(Me, EventArgs.Empty)
                Case "ADRS3LB"
                    vADRS3 = Page.Request.Params("ADRS3LB")
                Case "CLR"
                    Call Clear()
                    RaiseEvent ButtonClicked(Me, EventArgs.Empty)
            End Select
        Catch ex As Exception
            Err.Raise(Err.Number, ex.Source, ex.ToString)
        End Try
    End Sub

    '----------------------------------------------------------------------------
    Private Sub PostBack_SEL()
        ' Looks up by postal code when both parts were posted, otherwise by the full address. It
        ' fills the v* fields and stores the result table in the session as ZIPTBL, even when the
        ' table is empty.
        Dim db As AccessDatabase
        Dim strWK As String
        Dim tbl As New DataTable
        Dim al As New ArrayList

        ' The database path is relative to the current page's directory. With the empty password,
        ' no password clause is used.
        db = New AccessDatabase(Page.MapPath("") & "\ezcont\data\ezzipcode.mdb", "")
        Try
            '郵便番号が入力された場合
            vZIPCODE1 = Page.Request.Params("ZIP1")
            vZIPCODE2 = Page.Request.Params("ZIP2")
            ' The postal code search takes precedence: when both parts are non-empty, the address
            ' fields are not read at all.
            If vZIPCODE1 <> "" And vZIPCODE2 <> "" Then
                strWK = "SELECT * FROM ZIPCODE WHERE ZIP1=? AND ZIP2=?"
                tbl = db.ExecuteQuery(strWK, vZIPCODE1, vZIPCODE2)
                ' Any number of rows counts as a match. Row 0 supplies the prefecture and city,
                ' and all rows are kept for the town choice in Render.
                If tbl.Rows.Count > 0 Then
                    strSTATUS = "SEL-A"
                    vADRS1 = tbl.Rows(0).Item("ADRS1")
                    vADRS2 = tbl.Rows(0).Item("ADRS2")
                Else
                    vADRS1 = ""
                    vADRS2 = ""
                End If
            Else
                '住所が入力された場合
                vADRS1 = Page.Request.Params("ADRS1")
                vADRS2 = Page.Request.Params("ADRS2")
                vADRS3 = Page.Request.Params("ADRS3")
                ' All three address parts are required. Otherwise tbl stays the empty DataTable
                ' declared above and the count check below fails.
                If vADRS1 <> "" And vADRS2 <> "" And vADRS3 <> "" Then
                    strWK = "SELECT * FROM ZIPCODE WHERE ADRS1=? AND ADRS2=? AND ADRS3=?"
                    tbl = db.ExecuteQuery(strWK, vADRS1, vADRS2, vADRS3)
                End If
                ' Only exactly one row counts as an address match. Two or more rows are handled
                ' like none and leave the status at SEL.
                If tbl.Rows.Count = 1 Then
                    strSTATUS = "SEL-B"
                    vZIPCODE1 = tbl.Rows(0).Item("ZIP1")
                    vZIPCODE2 = tbl.Rows(0).Item("ZIP2")
                    vADRS1 = tbl.Rows(0).Item("ADRS1")
                    vADRS2 = tbl.Rows(0).Item("ADRS2")
                    vADRS3 = tbl.Rows(0).Item("ADRS3")
                Else
                    vADRS1 = ""
                    vADRS2 = ""
                End If
            End If

            '抽出した住所情報をSESSIONに保管する
            Page.Session("ZIPTBL") = tbl

        Catch ex As Exception
            Err.Raise(Err.Number, ex.Source, ex.ToString)
        End Try
    End Sub

    Public Sub Clear()
        ' Render reads nothing from the form on "SEL-B". The fields are unassigned unless
        ' ZipCode1-2 or Address1-4 were set on this request, so they render empty. The "CLR" set by
        ' RaisePostBackEvent is replaced here before Render sees it.
        strSTATUS = "SEL-B"
        ' Keys are set to empty strings rather than removed, so the property getters return "" for
        ' the rest of this request. Removing ZIPTBL sends Render down the zero-row text-box
        ' branch.
        Page.Session("ZIP1") = ""
        Page.Session("ZIP2") = ""
        Page.Session("ADRS1") = ""
        Page.Session("ADRS2") = ""
        Page.Session("ADRS3") = ""
        Page.Session("ADRS4") = ""
        Page.Session.Remove("ZIPTBL")
    End Sub

#End Region

    '----------------------------------------------------------------------------
    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        ' Runs on every request, before postback events. Lookup results and property values
        ' therefore last only for the request that produced them.
        Page.Session.Remove("ZIP1")
        Page.Session.Remove("ZIP2")
        Page.Session.Remove("ADRS1")
        Page.Session.Remove("ADRS2")
        Page.Session.Remove("ADRS3")
        Page.Session.Remove("ADRS4")
        Page.Session.Remove("ZIPTBL")
    End Sub

    '----------------------------------------
    '　未使用
    '----------------------------------------
    Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
    End Function

    '----------------------------------------
    '　未使用
    '----------------------------------------
    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
    End Sub

    '----------------------------------------
    '　値をHTMLのテキストとして出力できる形にする
    '----------------------------------------
    Private Function HtmlText(ByVal value As Object) As String
        ' Convert.ToString turns Nothing and DBNull into an empty string, so unset fields and null
        ' columns render as blank text.
        Return HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function

    '----------------------------------------------------------------------------
    'EzZipCodeコントロールの変数定義

    '''<附録>
    '''定数定義郡
    '''</附録>

    'バージョン
    Private strVersion As String = "EzZipCode Ver1.01"

    '''<附録>
    '''変数定義郡
    '''</附録>
    Dim strRtnData As String        '関数[Render]が返す値
    Dim strSTATUS As String = ""    'スクリプトから受け取ったパラメタを保持する
    ''' <summary>
    ''' Untyped variables holding the values Render prints. They may hold posted strings or column
    ''' values copied from lookup rows.
    ''' </summary>
    Dim vZIPCODE1
    Dim vZIPCODE2
    Dim vADRS1
    Dim vADRS2
    Dim vADRS3
    Dim vADRS4
    Dim vADRS3LB
    Dim tblZIP As New DataTable



End Class
