' A page for mapping lines of a chosen procedure and outlet to account codes in a paged grid, with
' a search helper for the client side. Three filter buttons (pending, marked, total) each reload
' the grid through FillRepeater and record the active filter in hdnAttrId, which paging, View and
' Clear reuse through FillRepeaterByStatus. FillMarkedStatus stores the row counts of those three
' queries in the button values, and Page_Load reads them on each request to pick a client
' visibility mode. Saving collects the filled grid rows and sends them to SaveOPMapping, and on
' success recounts and shows the marked view. Errors are logged with AddToLogFile and not
' rethrown.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports System.Web.Script.Serialization
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Collections.Generic
Imports System.Linq

Public Class FA_OPMarking
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' A new GenFunction and FAInterfaceBLL are created with each page instance, so nothing in them
    ''' carries over between requests through these fields.
    ''' </summary>
    Dim _genFun As New GenFunction
    Dim _FAInterfaceBLL As New FAInterfaceBLL

    ''' <summary>
    ''' CheckSession runs first on every request, postbacks included, before any data is loaded.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            _genFun.CheckSession()

            ' The procedure list is bound only on the first load, so a postback does not rebind it
            ' and reset the user's choice.
            If IsPostBack = False Then
                Dim selDt As DataTable
                Dim selHold As ListItem

                ' The placeholder is inserted after DataBind because binding replaces the items.
                ' Its empty value is what GetOPMapping and the save receive as the procedure when
                ' none is chosen.
                selHold = New ListItem("--Select Procedure--", "")
                selDt = _FAInterfaceBLL.GetProcedures("")
                txtSelProc.DataSource = selDt
                txtSelProc.DataTextField = "PDC_DESC"
                txtSelProc.DataValueField = "PD_CODE"
                txtSelProc.DataBind()
                txtSelProc.Items.Insert(0, selHold)
            End If

            ' Picks the mode from the counts posted back in the button values. 'N' when the total
            ' is empty or zero, 'T' when nothing is pending but some lines are marked (pending 0,
            ' marked 5), 'A' otherwise (pending 2, marked 5). Page_Load runs before click
            ' handlers, so a handler that calls FillMarkedStatus changes the counts only after
            ' this choice is made.
            If btnTotal.Value = "" Or btnTotal.Value = "0" Then
                _genFun.RunScript(Me, "SetVisibility('N')", True)
            ElseIf btnMarkPending.Value = 0 AndAlso btnMarked.Value > 0 Then
                _genFun.RunScript(Me, "SetVisibility('T')", True)
            Else
                _genFun.RunScript(Me, "SetVisibility('A')", True)
            End If

        Catch ex As Exception
            Dim _GFun As New GenFunction
            _GFun.AddToLogFile("FA_OPMarking: Page_Load:" & ex.Message, Nothing, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Resets to page 0, because the new filter may have fewer pages than the current index. It
    ''' also stores the filter name for later paging and search, and clears the search box, since
    ''' the grid is filled with no keyword.
    ''' </summary>
    Protected Sub btnMarkPending_ServerClick(sender As Object, e As System.EventArgs) Handles btnMarkPending.ServerClick
        Try
            grdMarking.PageIndex = 0
            FillRepeater(True, "", Nothing)
            _genFun.RunScript(Me, "SetActiveButtonClass('btnMarkPending');", True)
            hdnAttrId.Value = "btnMarkPending"
            txtSearch.Value = Nothing

        Catch ex As Exception
            Dim _GFun As New GenFunction
            _GFun.AddToLogFile("FA_OPMarking: btnMarkPending_ServerClick:" & ex.Message, Nothing, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as the pending button, but with pending False to show mapped lines.
    ''' </summary>
    Protected Sub btnMarked_ServerClick(sender As Object, e As System.EventArgs) Handles btnMarked.ServerClick
        Try
            grdMarking.PageIndex = 0
            FillRepeater(False, "", Nothing)
            _genFun.RunScript(Me, "SetActiveButtonClass('btnMarked');", True)
            hdnAttrId.Value = "btnMarked"
            txtSearch.Value = Nothing

        Catch ex As Exception
            Dim _GFun As New GenFunction
            _GFun.AddToLogFile("FA_OPMarking: btnMarked_ServerClick:" & ex.Message, Nothing, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern, with all = "ALL" so every line is listed whatever its state.
    ''' </summary>
    Protected Sub btnTotal_ServerClick(sender As Object, e As System.EventArgs) Handles btnTotal.ServerClick
        Try
            grdMarking.PageIndex = 0
            FillRepeater(False, "ALL", Nothing)
            _genFun.RunScript(Me, "SetActiveButtonClass('btnTotal');", True)
            hdnAttrId.Value = "btnTotal"
            txtSearch.Value = Nothing

        Catch ex As Exception
            Dim _GFun As New GenFunction
            _GFun.AddToLogFile("FA_OPMarking: btnTotal_ServerClick:" & ex.Message, Nothing, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Only rows on the grid's current page are read, because GridView.Rows holds just the
    ''' displayed page. A row is sent only when both the hidden account code and the visible account
    ''' text are non-blank, and every other row is skipped.
    ''' </summary>
    Protected Sub btSave_Click(sender As Object, e As System.EventArgs) Handles btSave.ServerClick
        Dim FAAccountMapObj As List(Of FAAccountMapDto) = New List(Of FAAccountMapDto)
        Dim sExceptObj As Object
        Dim i As Integer

        Try
            With grdMarking
                For i = 0 To grdMarking.Rows.Count - 1
                    Dim tmpFAAccountMapDto As New FAAccountMapDto
                    If Not CType(.Rows(i).FindControl("hdnAccCode"), HtmlControls.HtmlInputHidden).Value.Trim() = "" And Not CType(.Rows(i).FindControl("txtAccount"), HtmlControls.HtmlInputText).Value.Trim() = "" Then
                        tmpFAAccountMapDto.AccountCode1 = CType(.Rows(i).FindControl("hdnAccCode"), HtmlControls.HtmlInputHidden).Value
                        tmpFAAccountMapDto.AccountCode2 = CType(.Rows(i).FindControl("hdndiscAccCode"), HtmlControls.HtmlInputHidden).Value
                        tmpFAAccountMapDto.status = CType(.Rows(i).FindControl("cmbstatus"), DropDownList).SelectedValue
                        tmpFAAccountMapDto.oucode = CType(.Rows(i).FindControl("hdnOUCode"), HtmlControls.HtmlInputHidden).Value
                        tmpFAAccountMapDto.mocode = CType(.Rows(i).FindControl("hdnMoCode"), HtmlControls.HtmlInputHidden).Value
                        tmpFAAccountMapDto.SubCode = CType(.Rows(i).FindControl("hdnDepCode"), HtmlControls.HtmlInputHidden).Value
                        ' Each record takes the hospital code from the session and the main code
                        ' from the selected procedure, so all records in one save share them.
                        tmpFAAccountMapDto.HospitalCode = Session("HoCode")
                        tmpFAAccountMapDto.MainCode = txtSelProc.Value
                        FAAccountMapObj.Add(tmpFAAccountMapDto)
                    End If
                Next
            End With
            ' The result is typed as Object. Only a Boolean result is handled, so any other value
            ' shows no message and leaves the grid as it is.
            sExceptObj = _FAInterfaceBLL.SaveOPMapping(FAAccountMapObj)
            If TypeOf sExceptObj Is Boolean Then
                If sExceptObj Then
                    _genFun.RunScript(Me, "ShowError('Info','Data Saved Successfully')", True)
                    ' Counts are refreshed before the grid is reloaded, so the button totals
                    ' include the rows just saved. The page then switches to the marked view on
                    ' page 0.
                    FillMarkedStatus()
                    grdMarking.PageIndex = 0
                    FillRepeater(False, "", Nothing)
                    _genFun.RunScript(Me, "SetActiveButtonClass('btnMarked');", True)
                    hdnAttrId.Value = "btnMarked"
                Else
                    _genFun.RunScript(Me, "ShowError('Error','There is an Error')", True)
                End If
            End If
        Catch ex As Exception
            Dim _GenFx As New GenFunction
            _GenFx.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' When no filter has been chosen (hdnAttrId empty, as after counterok_Click), the new page is
    ''' loaded with all = "ALL". Otherwise the stored filter is applied again with the current
    ''' search text, so paging keeps both.
    ''' </summary>
    Protected Sub grdMarking_PageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grdMarking.PageIndexChanging
        Try
            grdMarking.PageIndex = e.NewPageIndex
            If hdnAttrId.Value = "" Then
                FillRepeater(True, "ALL", Nothing)
            Else
                FillRepeaterByStatus(txtSearch.Value)
            End If

        Catch ex As Exception
            Dim _GFun As New GenFunction
            _GFun.AddToLogFile("FA_OPMarking: grdMarking_PageIndexChanging:" & ex.Message, Nothing, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Applies the typed keyword to the active filter from page 0. With no filter stored,
    ''' FillRepeaterByStatus matches no case and the grid keeps its current rows.
    ''' </summary>
    Protected Sub btnView_ServerClick(sender As Object, e As System.EventArgs) Handles btnView.ServerClick
        Try
            grdMarking.PageIndex = 0
            FillRepeaterByStatus(txtSearch.Value)

        Catch ex As Exception
            Dim _GFun As New GenFunction
            _GFun.AddToLogFile("FA_OPMarking: btnView_ServerClick:" & ex.Message, Nothing, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The search box is cleared before the call, so the active filter is reloaded with no keyword.
    ''' </summary>
    Protected Sub btnClear_ServerClick(sender As Object, e As System.EventArgs) Handles btnClear.ServerClick
        Try
            txtSearch.Value = Nothing
            grdMarking.PageIndex = 0
            FillRepeaterByStatus(txtSearch.Value)
        Catch ex As Exception
            Dim _GFun As New GenFunction
            _GFun.AddToLogFile("FA_OPMarking: btnClear_ServerClick:" & ex.Message, Nothing, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the counts for the chosen procedure and outlet, then shows all lines from the first
    ''' page, with no filter chosen.
    ''' </summary>
    Protected Sub counterok_Click(sender As Object, e As System.EventArgs) Handles counterok.ServerClick
        ' FillMarkedStatus may queue a client click on btnTotal when nothing is pending. That
        ' click runs after this response has been rendered.
        FillMarkedStatus()
        _genFun.RunScript(Me, "SetVisibility('A')", True)
        grdMarking.PageIndex = 0
        ' Clearing the stored filter sends later paging down its "ALL" branch. View and Clear do
        ' nothing until a filter button is clicked.
        hdnAttrId.Value = ""
        FillRepeater(False, "ALL", Nothing)
    End Sub

    ''' <summary>
    ''' Static page method called from client script with the keys Type, sFilter and CtrlId. It
    ''' returns an HTML list fragment. A missing key throws, which the catch turns into "Error
    ''' Happens". A Type other than Account or Proc returns an empty string.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function LoadAjax(paramData As Dictionary(Of String, String)) As String
        Dim tblData As DataTable
        Dim _FAInterface As New FAInterfaceBLL
        Dim sbData As StringBuilder = New StringBuilder()

        Try
            ' Len of a missing session value is 0, so an expired session gets a message list
            ' instead of data.
            If Len(HttpContext.Current.Session("UserCode")) <= 0 Then
                sbData.AppendLine("<Ul>")
                sbData.AppendLine("<li><a><span style='color:red'>Session Expired</span></a><li>")
                sbData.AppendLine("</Ul>")
            Else
                Select Case paramData("Type")
                    Case "Account"
                        tblData = _FAInterface.GetAccountMaster(paramData("sFilter"))
                        If tblData.Rows.Count > 0 Then
                            sbData.AppendLine("<Ul>")
                        End If
                        For Each dRow As DataRow In tblData.Rows
                            ' Text that goes inside the javascript: link passes through ScriptArg,
                            ' and the visible text is encoded by HighlightText with the matched
                            ' part wrapped in a red span.
                            sbData.AppendLine("<li><a href=""javascript:SelectAccount('" & ScriptArg(dRow("CACC_DESC").ToString()) & "'," & dRow("NACC_CODE") & ",'" & ScriptArg(paramData("CtrlId")) & "');"">" & HighlightText(dRow("CACC_DESC").ToString(), paramData("sFilter"), "<span style='color:red'>") & "</a></li>")
                        Next
                        If tblData.Rows.Count > 0 Then
                            sbData.AppendLine("</Ul>")
                        Else
                            sbData.AppendLine("<Ul>")
                            sbData.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                            sbData.AppendLine("</Ul>")
                        End If

                    Case "Proc"
                        tblData = _FAInterface.GetProcedures(paramData("sFilter"))
                        If tblData.Rows.Count > 0 Then
                            sbData.AppendLine("<Ul class='ulProc'>")
                        End If
                        For Each dRow As DataRow In tblData.Rows
                            ' The procedure link passes description, procedure code, OU code and
                            ' target control id, each through ScriptArg. Here the highlight uses a
                            ' bare span, which the page styles can target.
                            sbData.AppendLine("<li  class='liProc'><a href=""javascript:SelectProcedure('" & ScriptArg(dRow("PDC_DESC").ToString()) & "','" & ScriptArg(dRow("PD_CODE").ToString()) & "', '" & ScriptArg(dRow("OU_CODE").ToString()) & "', '" & ScriptArg(paramData("CtrlId")) & "');"">" & HighlightText(dRow("PDC_DESC").ToString(), paramData("sFilter"), "<span>") & "</a></li>")
                        Next
                        If tblData.Rows.Count > 0 Then
                            sbData.AppendLine("</Ul>")
                        Else
                            sbData.AppendLine("<Ul id='ulSelProc'>")
                            sbData.AppendLine("<li id='liSelProc'><a><span style='color:red'>No Data Found</span></a><li>")
                            sbData.AppendLine("</Ul>")
                        End If
                End Select
            End If

            LoadAjax = sbData.ToString()
        Catch ex As Exception
            Dim _GFun As New GenFunction
            _GFun.AddToLogFile("Failed to LoadAjax :" & ex.Message, Nothing, "", "")
            LoadAjax = "Error Happens"
        End Try
    End Function

    Private Shared Function ScriptArg(ByVal value As String) As String
        Return HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(value).Replace("%", "\u0025"))
    End Function

    ''' <summary>
    ''' Matches the filter literally and case-insensitively, HTML-encoding all text. openTag is
    ''' inserted raw and always closed with &lt;/span&gt;, so it must open a span. The highlighted
    ''' part shows the matched text in its own case, e.g. "Blood" with "bl" gives
    ''' "&lt;span&gt;Bl&lt;/span&gt;ood". An empty filter returns the whole text encoded.
    ''' </summary>
    Private Shared Function HighlightText(ByVal text As String, ByVal filter As String, ByVal openTag As String) As String
        Dim sb As New StringBuilder()
        Dim pos As Integer = 0
        If Not String.IsNullOrEmpty(filter) Then
            ' Regex.Escape makes the filter a literal match, so "a+b" matches only that text.
            ' Matches come left to right and do not overlap, so pos never passes m.Index.
            For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(text, System.Text.RegularExpressions.Regex.Escape(filter), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                ' Encodes the unmatched text between the end of the previous match and the start
                ' of this one.
                sb.Append(HttpUtility.HtmlEncode(text.Substring(pos, m.Index - pos)))
                sb.Append(openTag).Append(HttpUtility.HtmlEncode(m.Value)).Append("</span>")
                pos = m.Index + m.Length
            Next
        End If
        ' Adds the tail after the last match. When there is no match or no filter, this is the
        ' whole text.
        sb.Append(HttpUtility.HtmlEncode(text.Substring(pos)))
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' pending True selects pending lines and False mapped lines. all = "ALL" selects every line.
    ''' strKeywd is the search text.
    ''' </summary>
    Public Sub FillRepeater(ByVal pending As Boolean, Optional ByVal all As String = "", Optional ByVal strKeywd As String = Nothing)
        Try
            Dim Tdt As DataTable
            ' Besides the filter arguments, the query is narrowed by the session hospital code,
            ' the hidden outlet code and the selected procedure.
            Tdt = _FAInterfaceBLL.GetOPMapping(Session("HoCode"), pending, all, strKeywd, hdnOutletCode.Value, txtSelProc.Value)
            If Tdt.Rows.Count > 0 And Not IsNothing(Tdt) Then
                grdMarking.DataSource = Tdt
                grdMarking.DataBind()
            Else
                ' Binding to Nothing empties the grid, so rows from an earlier filter do not stay
                ' visible when the query returns none.
                grdMarking.DataSource = Nothing
                grdMarking.DataBind()
                Exit Sub
            End If

        Catch ex As Exception
            Dim _GenFx As New GenFunction
            _GenFx.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Runs three GetOPMapping queries for the same hospital, outlet and procedure: pending,
    ''' mapped, and all. Their row counts are stored as the button values that Page_Load reads on
    ''' the next request.
    ''' </summary>
    Public Sub FillMarkedStatus()
        Try
            Dim dtPending As DataTable
            Dim dtMarked As DataTable
            Dim dtTotal As DataTable
            dtPending = _FAInterfaceBLL.GetOPMapping(Session("HoCode"), True, "", "", hdnOutletCode.Value, txtSelProc.Value)
            ' When nothing is pending, a client-side click on btnTotal is queued. That posts back
            ' and shows every line instead of an empty pending view.
            If dtPending.Rows.Count > 0 And Not IsNothing(dtPending) Then

            Else
                _genFun.RunScript(Me, "$('#btnTotal').trigger('click')", True)
            End If
            btnMarkPending.Value = dtPending.Rows.Count
            dtMarked = _FAInterfaceBLL.GetOPMapping(Session("HoCode"), False, "", "", hdnOutletCode.Value, txtSelProc.Value)
            btnMarked.Value = dtMarked.Rows.Count
            dtTotal = _FAInterfaceBLL.GetOPMapping(Session("HoCode"), False, "ALL", "", hdnOutletCode.Value, txtSelProc.Value)
            btnTotal.Value = dtTotal.Rows.Count
            ' The button value is a string holding the count. A zero total adds a warning on top
            ' of the queued btnTotal click.
            If btnTotal.Value = 0 Then
                _genFun.RunScript(Me, "ShowError('Warning','No data Found')", False)
            End If

        Catch ex As Exception
            Dim _GenFx As New GenFunction
            _GenFx.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' DBNull gives an empty string. Any other value is formatted as dd/MM/yyyy by GetDateString.
    ''' </summary>
    Protected Function DateNULLcheck(ByVal ObjDate As Object) As String
        If IsDBNull(ObjDate) Then
            DateNULLcheck = ""
        Else
            DateNULLcheck = _genFun.GetDateString(ObjDate, "dd/MM/yyyy")
        End If
    End Function

    ''' <summary>
    ''' Maps the stored filter name to the same FillRepeater arguments the three buttons use, adding
    ''' the keyword. It restores the active button style, because the script runs only on the
    ''' response it is registered on. Any other value, including empty, leaves the grid unchanged.
    ''' </summary>
    Public Sub FillRepeaterByStatus(Optional ByVal strKeywd As String = Nothing)
        Try
            Select Case hdnAttrId.Value
                Case "btnMarkPending"
                    FillRepeater(True, "", strKeywd)
                    _genFun.RunScript(Me, "SetActiveButtonClass('btnMarkPending');", True)
                    hdnAttrId.Value = "btnMarkPending"
                Case "btnMarked"
                    FillRepeater(False, "", strKeywd)
                    _genFun.RunScript(Me, "SetActiveButtonClass('btnMarked');", True)
                    hdnAttrId.Value = "btnMarked"
                Case "btnTotal"
                    FillRepeater(False, "ALL", strKeywd)
                    _genFun.RunScript(Me, "SetActiveButtonClass('btnTotal');", True)
                    hdnAttrId.Value = "btnTotal"
            End Select

        Catch ex As Exception
            Dim _GenFx As New GenFunction
            _GenFx.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' DBNull gives an empty string. The length test uses the trimmed text, but the cut is taken
    ''' from the untrimmed text. With Len 4, "abcdef" gives "abcd", while "  abc" with Len 3 is
    ''' returned whole because its trimmed length is not over 3.
    ''' </summary>
    Protected Function TrimString(ByVal obj As Object, ByVal Len As Integer) As String
        If IsDBNull(obj) Then
            TrimString = ""
        Else
            If obj.ToString().Trim.Length > Len Then
                TrimString = obj.ToString.Substring(0, Len)
            Else
                TrimString = obj.ToString
            End If
        End If
    End Function
End Class
