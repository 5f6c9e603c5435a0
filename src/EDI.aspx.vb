Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Globalization
Imports System.Web.UI.WebControls
Imports ClsWebInventory
Imports ClsWebInventory.Documents
Imports CLRUtility


Partial Class Inventory_EDI
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Database helper shared by every query and update on the page. Its List calls return
    ''' DataTables and sqlExecute runs updates, all against objCnn.
    ''' </summary>
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' Opened anew in Page_Load on every request, postbacks included. The search and status-filter
    ''' handlers run after Load in the page lifecycle, so they can reuse it.
    ''' </summary>
    Dim objCnn As New MySqlConnection
    Dim InvC As CultureInfo
    ''' <summary>
    ''' Language id handed to the DropDownListDate day, month and year builders.
    ''' </summary>
    Dim LangID As Integer = 2


#Region "Page Load"
    ''' <summary>
    ''' Handles two GET commands carried by the links that getElectroniDataInterchange renders:
    ''' action=1 for rows of supplier 161 and action=2 for every other supplier. Each link carries
    ''' log_id, file names, folder and vendorId. After the command it resets the filters and
    ''' re-renders the list, so the row's new log_status shows in the same response.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Dim result_text As String
            objCnn = objDB.EstablishConnection
            ' Commands and the initial filter setup run only on a first GET. Postbacks from the
            ' search button or the status list are handled by their own event handlers.
            If (Not Page.IsPostBack) Then

                If (Not Request.QueryString("action") Is Nothing) Then

                    ' The query value is a string compared with an integer through late-bound
                    ' conversion. A non-numeric action raises an exception, which the outer Catch
                    ' turns into the failure alert.
                    If (Request.QueryString("action") = 1) Then
                        '//*** SEND FILE HO *******////////
                        '//*** GET FILE ON FTP SERVER 


                        Dim filename_head As String = ""
                        Dim filename_detail As String = ""
                        Dim folder_name As String = ""
                        Dim confirm_detail As Boolean = False
                        Dim confirm_head As Boolean = False
                        Dim results_text As String = ""
                        filename_head = Request.QueryString("file_header")
                        filename_detail = Request.QueryString("file_detail")
                        folder_name = Request.QueryString("file_folder")
                        Dim vendor_id As Integer = CInt(Request.QueryString("vendorId"))

                        ' The header file goes first. Because of AndAlso, the detail file is tried
                        ' only when the header succeeded, so a failed header leaves both flags
                        ' False and the detail untouched.
                        confirm_head = sendDataToFTPServer(folder_name, filename_head, vendor_id, results_text)
                        confirm_detail = confirm_head AndAlso sendDataToFTPServer(folder_name, filename_detail, vendor_id, results_text)
                        ' Both transfers must succeed for the success alert; any other outcome
                        ' shows the generic failure alert.
                        If (confirm_head = True And confirm_detail = True) Then
                            ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('!! ระบบส่งข้อมูลเรียบร้อยแล้ว');", True)

                        Else
                            ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('!! ระบบส่งข้อมูลไม่สำเสร็จ');", True)
                        End If


                    ElseIf (Request.QueryString("action") = 2) Then

                        '//*** SEND FILE BRANCH SHOP *******////////
                        Dim file_head As String = ""
                        Dim file_detail As String = ""
                        Dim file_folder As String = ""
                        Dim confirm_detail As Boolean = False
                        Dim confirm_head As Boolean = False
                        Dim results_text As String = ""
                        Dim objTable As New DataTable
                        Dim dat_path As String = ""
                        Dim dat_filePath As String = ""
                        Dim dat_fullpath As String = ""
                        Dim vendorId As Integer
                        vendorId = CInt(Request.QueryString("vendorId"))
                        file_head = Request.QueryString("file_header")
                        file_detail = Request.QueryString("file_detail")
                        file_folder = Request.QueryString("file_folder")


                        ' Vendors 59 and 100276 use the variant that puts the file under a
                        ' shop-specific remote folder, and every other vendor uses the plain
                        ' variant. Only the header file is transferred for action 2, which matches
                        ' the single file link rendered for these rows.
                        Select Case vendorId
                            Case 59, 100276
                                confirm_head = sendDataToFTPServerSysaria(file_folder, file_head, results_text)
                                If confirm_head Then

                                    ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('!! ระบบส่งข้อมูลเรียบร้อยแล้ว');", True)

                                Else

                                    ' The helper's error text is JavaScript-encoded so that quotes
                                    ' or line breaks in it cannot break the alert's script string.
                                    ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('!! ระบบส่งข้อมูลไม่สำเสร็จ " & HttpUtility.JavaScriptStringEncode(results_text) & "');", True)
                                End If

                            Case Else
                                ' result_text is passed ByRef here, so an error message set by the
                                ' helper or the log update path reaches the alert below.
                                confirm_head = sendDataToFTPServerELRARIO(file_folder, file_head, results_text)
                                If confirm_head Then

                                    ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('!! ระบบส่งข้อมูลเรียบร้อยแล้ว');", True)

                                Else

                                    ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('!! ระบบส่งข้อมูลไม่สำเสร็จ " & HttpUtility.JavaScriptStringEncode(results_text) & "');", True)
                                End If
                        End Select
                    End If
                End If

                ' The status filter starts at 0, so the first view lists only rows whose
                ' log_status is 0, shown with new_icon.gif.
                ddl_status.SelectedValue = CStr(0)


                ' Passing 0 fills each drop-down with every entry. The SelectedValue assignments
                ' below need today's day, month and year to be among those items.
                Call ShowDay(0)
                Call ShowMonth(0)
                Call ShowYear(0)

                Me.RdoDocs_DdlDay.SelectedValue = Now.Day
                Me.RdoDocs_DdlMonth.SelectedValue = Now.Month
                Me.RdoDocs_DdlYear.SelectedValue = Now.Year
                ' Renders the rows for today's date with the status filter just set.
                result_text = getElectroniDataInterchange()

                results.Text = result_text


            End If

        Catch ex As Exception

            ' Any exception from the command branches, the drop-down setup or the list query ends
            ' up here. Its message is shown in the failure alert and the results text is left
            ' unchanged.
            ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('!! ระบบส่งข้อมูลไม่สำเสร็จ " & HttpUtility.JavaScriptStringEncode(ex.Message) & "');", True)
        End Try
    End Sub
#End Region

#Region "FTP SERVER DATA"

    ''' <summary>
    ''' Builds HTML table rows for the results control from purchasedocument_log joined with
    ''' vendors, for the date chosen in the three drop-downs. Rows are optionally filtered by
    ''' log_status and ordered newest update first. It returns an empty string when the drop-downs
    ''' don't form a valid date.
    ''' </summary>
    Public Function getElectroniDataInterchange() As String

        Dim result_data As System.Text.StringBuilder
        Dim dss_date As New Date
        Dim objTable As New DataTable
        Dim sqlStr As String = ""
        Dim Condition As String = ""
        Try
            ' An impossible combination, such as day 31 with month 4, throws here, and the
            ' function returns an empty string without querying.
            dss_date = New Date(CInt(Me.RdoDocs_DdlYear.SelectedValue), CInt(Me.RdoDocs_DdlMonth.SelectedValue), CInt(Me.RdoDocs_DdlDay.SelectedValue))
        Catch ex As Exception
            getElectroniDataInterchange = ""
            Exit Function
        End Try

        ' A selected value of -1 means no status filter. Any other value is added as an equality
        ' condition on log_status.
        If ddl_status.SelectedValue <> -1 Then
            Condition = " AND log_status=" & ddl_status.SelectedValue
        End If

        ' log_date is compared with the date formatted by Utilitys.FormatDate, so only the logs of
        ' that single day are listed.
        sqlStr = "SELECT * FROM purchasedocument_log a INNER JOIN vendors b ON a.supplier_id=b.vendorid " & _
                "WHERE a.log_date=" & Utilitys.FormatDate(dss_date) & Condition & " ORDER BY a.log_updatedate DESC ;"

        objTable = objDB.List(sqlStr, objCnn)
        result_data = New System.Text.StringBuilder
        Dim icon_name As String = "new_icon.gif"

        ' With no rows the StringBuilder stays empty and the function returns an empty string.
        If objTable.Rows.Count > 0 Then
            For i As Integer = 0 To objTable.Rows.Count - 1

                ' The icons follow the statuses written by the send functions: 1 after a
                ' successful transfer, 99 after a failure, and 0 for a log that has not been sent
                ' yet.
                If objTable.Rows(i)("log_status") = 1 Then
                    icon_name = "checkbl.gif"
                ElseIf objTable.Rows(i)("log_status") = 99 Then
                    icon_name = "crossbl.gif"
                ElseIf objTable.Rows(i)("log_status") = 0 Then
                    icon_name = "new_icon.gif"
                End If

                ' Supplier 161 rows show both header and detail download links, and their send
                ' link uses action=1, which transfers both files. Other suppliers show only the
                ' header link and use action=2.
                If objTable.Rows(i)("supplier_id") = 161 Then
                    ' Text fields are HTML-encoded and query values URL-encoded before they go
                    ' into the markup. The confirm() on the send link lets the user cancel before
                    ' the page is requested.
                    result_data.Append("<tr><td align=""center"">" & i + 1 & ".</td>" & _
                                                       "<td align=""center""><img src=""../images/BackOffice/" & icon_name & """ ></td>" & _
                                                       "<td>" & HttpUtility.HtmlEncode(objTable.Rows(i)("document_number")) & "</td>" & _
                                                       "<td>" & HttpUtility.HtmlEncode(objTable.Rows(i)("vendorName")) & "</td>" & _
                                                       "<td><div><a href=""DownloadFile.aspx?file_name=" & HttpUtility.UrlEncode(objTable.Rows(i)("file_head").ToString()) & "&file_folder=" & HttpUtility.UrlEncode(objTable.Rows(i)("file_folder").ToString()) & """>" & HttpUtility.HtmlEncode(objTable.Rows(i)("file_head")) & "</a></div>" & _
                                                       "<div><a href=""DownloadFile.aspx?file_name=" & HttpUtility.UrlEncode(objTable.Rows(i)("file_details").ToString()) & "&file_folder=" & HttpUtility.UrlEncode(objTable.Rows(i)("file_folder").ToString()) & """>" & HttpUtility.HtmlEncode(objTable.Rows(i)("file_details")) & "</a></div></td>" & _
                                                       "<td>" & objTable.Rows(i)("log_date") & "</td>" & _
                                                       "<td>" & objTable.Rows(i)("log_updatedate") & "</td>" & _
                                                       "<td align=""center""><a title=""SEND FILE"" href=""EDI.aspx?action=1&log_id=" & objTable.Rows(i)("id") & _
                                                       "&file_header=" & HttpUtility.UrlEncode(objTable.Rows(i)("file_head").ToString()) & "&file_detail=" & HttpUtility.UrlEncode(objTable.Rows(i)("file_details").ToString()) & _
                                                       "&file_folder=" & HttpUtility.UrlEncode(objTable.Rows(i)("file_folder").ToString()) & "&vendorId=" & objTable.Rows(i)("supplier_id") & """ " & _
                                                       "onClick=" & Chr(34) & "javascript:return confirm('คุณต้องการส่งเอกสารสังซื่อไปยังผู้จัดจำหน่ายใช่หรือไม่')" & Chr(34) & ">" & _
                                                       "<img src=""../images/BackOffice/files_import.gif"" ></a></td></tr>")

                Else
                    result_data.Append("<tr><td align=""center"">" & i + 1 & ".</td>" & _
                                                       "<td align=""center""><img src=""../images/BackOffice/" & icon_name & """ ></td>" & _
                                                       "<td>" & HttpUtility.HtmlEncode(objTable.Rows(i)("document_number")) & "</td>" & _
                                                       "<td>" & HttpUtility.HtmlEncode(objTable.Rows(i)("vendorName")) & "</td>" & _
                                                       "<td><div><a href=""DownloadFile.aspx?file_name=" & HttpUtility.UrlEncode(objTable.Rows(i)("file_head").ToString()) & "&file_folder=" & HttpUtility.UrlEncode(objTable.Rows(i)("file_folder").ToString()) & """>" & HttpUtility.HtmlEncode(objTable.Rows(i)("file_head")) & "</a></div>" & _
                                                       "</td>" & _
                                                       "<td>" & objTable.Rows(i)("log_date") & "</td>" & _
                                                       "<td>" & objTable.Rows(i)("log_updatedate") & "</td>" & _
                                                       "<td align=""center""><a title=""SEND FILE"" href=""EDI.aspx?action=2&log_id=" & objTable.Rows(i)("id") & _
                                                       "&file_header=" & HttpUtility.UrlEncode(objTable.Rows(i)("file_head").ToString()) & "&file_detail=" & HttpUtility.UrlEncode(objTable.Rows(i)("file_details").ToString()) & _
                                                       "&file_folder=" & HttpUtility.UrlEncode(objTable.Rows(i)("file_folder").ToString()) & "&vendorId=" & objTable.Rows(i)("supplier_id") & """ " & _
                                                       "onClick=" & Chr(34) & "javascript:return confirm('คุณต้องการส่งเอกสารสังซื่อไปยังผู้จัดจำหน่ายใช่หรือไม่')" & Chr(34) & ">" & _
                                                       "<img src=""../images/BackOffice/files_import.gif"" ></a></td></tr>")
                End If

            Next

        End If

        getElectroniDataInterchange = result_data.ToString()

    End Function

    ''' <summary>
    ''' Fills the day drop-down from the DropDownListDate list for LangID. A selDay of 0 adds every
    ''' entry; any other value adds only the entry whose Value equals it, or nothing when none
    ''' matches. For example, selDay 15 leaves a single item with value 15 if the list holds one.
    ''' </summary>
    Public Sub ShowDay(ByVal selDay As Integer)

        Dim ListItems As ListItem
        Dim Col As List(Of DropDownListDate_Data)

        RdoDocs_DdlDay.Items.Clear()
        Col = ClsWebInventory.Shops.DropDownListDate.Day(LangID)
        If Col.Count > 0 Then

            If selDay = 0 Then
                For index As Integer = 0 To Col.Count - 1
                    ListItems = New ListItem
                    ListItems.Text = Col(index).Text
                    ListItems.Value = Col(index).Value
                    RdoDocs_DdlDay.Items.Add(ListItems)
                Next

            Else
                For index As Integer = 0 To Col.Count - 1
                    If selDay = Col(index).Value Then
                        ListItems = New ListItem
                        ListItems.Text = Col(index).Text
                        ListItems.Value = Col(index).Value
                        RdoDocs_DdlDay.Items.Add(ListItems)
                        Exit For
                    End If
                Next
            End If

        End If


    End Sub

    ''' <summary>
    ''' Follows the ShowDay pattern for the month drop-down: 0 lists every month, and any other
    ''' value lists only the matching one.
    ''' </summary>
    Public Sub ShowMonth(ByVal selMonth As Integer)

        Dim ListItems As ListItem
        Dim Col As List(Of DropDownListDate_Data)


        RdoDocs_DdlMonth.Items.Clear()
        Col = ClsWebInventory.Shops.DropDownListDate.Month(LangID)

        If Col.Count > 0 Then

            If selMonth = 0 Then
                For index As Integer = 0 To Col.Count - 1
                    ListItems = New ListItem
                    ListItems.Text = Col(index).Text
                    ListItems.Value = Col(index).Value
                    RdoDocs_DdlMonth.Items.Add(ListItems)
                Next
            Else
                For index As Integer = 0 To Col.Count - 1
                    If selMonth = Col(index).Value Then
                        ListItems = New ListItem
                        ListItems.Text = Col(index).Text
                        ListItems.Value = Col(index).Value
                        RdoDocs_DdlMonth.Items.Add(ListItems)
                        Exit For
                    End If
                Next

            End If

        End If


    End Sub

    ''' <summary>
    ''' Follows the same pattern for the year drop-down, taking its list from DropDownListDate.Year
    ''' with LangID and 3.
    ''' </summary>
    Public Sub ShowYear(ByVal selYear As Integer)

        Dim ListItems As ListItem
        Dim Col As List(Of DropDownListDate_Data)

        RdoDocs_DdlYear.Items.Clear()

        Col = ClsWebInventory.Shops.DropDownListDate.Year(LangID, 3)

        If Col.Count > 0 Then
            If selYear = 0 Then
                For index As Integer = 0 To Col.Count - 1
                    ListItems = New ListItem
                    ListItems.Text = Col(index).Text
                    ListItems.Value = Col(index).Value
                    RdoDocs_DdlYear.Items.Add(ListItems)
                Next

            Else
                For index As Integer = 0 To Col.Count - 1
                    If selYear = Col(index).Value Then
                        ListItems = New ListItem
                        ListItems.Text = Col(index).Text
                        ListItems.Value = Col(index).Value
                        RdoDocs_DdlYear.Items.Add(ListItems)
                        Exit For
                    End If
                Next
            End If
        End If


    End Sub

    ''' <summary>
    ''' Re-renders the list with the current date drop-downs and the newly chosen status. It relies
    ''' on objCnn, opened by Page_Load earlier in the same request.
    ''' </summary>
    Protected Sub ddl_status_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ddl_status.SelectedIndexChanged

        Dim result_data As String = ""

        result_data = getElectroniDataInterchange()

        results.Text = result_data
    End Sub


#End Region

    ''' <summary>
    ''' Called once per file for supplier 161 (action 1). It reads FTP settings from
    ''' ProgramPropertyValue, then calls the FTP helper with the file's App_Data folder. The outcome
    ''' is recorded on the purchasedocument_log row named by the log_id query value: status 1 on
    ''' success, or 99 with the escaped error text on failure. When the settings are incomplete it
    ''' returns False and leaves the log untouched.
    ''' </summary>
    Public Function sendDataToFTPServer(ByVal file_folder As String, ByVal file_name As String, ByVal vendor_id As Integer, ByVal result_text As String) As Boolean

        Dim ftpServerIP As String = ""
        Dim localstoragepath As String = ""
        Dim objTable As New DataTable
        Dim datFilepath As String = ""
        Dim dat_fullpath As String = ""
        Dim username As String = ""
        Dim password As String = ""
        Dim log_id As Integer = CInt(Request.QueryString("log_id"))
        Dim value_propertyID As Integer
        Dim sqlstr As String
        Dim flag As Boolean

        ' Supplier 161 reads property 17. Any other vendor tries property 1000 and falls back to
        ' 18 when that row is absent.
        If vendor_id = 161 Then
            value_propertyID = 17
            sqlstr = "SELECT *  FROM ProgramPropertyValue WHERE ProgramTypeID=3 AND PropertyID=" & value_propertyID & " AND KeyID=1"
            objTable = objDB.List(sqlstr, objCnn)

        Else

            value_propertyID = 1000
            sqlstr = "SELECT *  FROM ProgramPropertyValue WHERE ProgramTypeID=3 AND PropertyID=" & value_propertyID & " AND KeyID=1"
            objTable = objDB.List(sqlstr, objCnn)

            If (objTable.Rows.Count = 0) Then
                value_propertyID = 18
                sqlstr = "SELECT *  FROM ProgramPropertyValue WHERE ProgramTypeID=3 AND PropertyID=" & value_propertyID & " AND KeyID=1"
                objTable = objDB.List(sqlstr, objCnn)
            End If
        End If
        ' Rows.Count converts to Boolean, so any nonzero count passes. A NULL text value leaves
        ' every setting empty, and the function returns False.
        If objTable.Rows.Count AndAlso Not IsDBNull(objTable.Rows(0)("PropertyTextValue")) Then

            Dim text_value As String = ""
            text_value = objTable.Rows(0)("PropertyTextValue")
            Dim textcolAr As String()

            ' The setting is a comma-separated list whose items 1 to 4 hold key=value pairs for
            ' server, user name, password and remote path; item 0 is ignored. For
            ' "x,host=h1,user=u1,pass=p1,dir=in" this gives server h1, user u1, password p1 and
            ' path "in/". Fewer than five items throw an IndexOutOfRangeException, which
            ' Page_Load's Catch reports. A value containing "=" keeps only the text between the
            ' first and second "=".
            If text_value.IndexOf(",") > 0 Then
                textcolAr = text_value.Split(",")

                ftpServerIP = textcolAr(1).Split("=")(1)
                username = textcolAr(2).Split("=")(1)
                password = textcolAr(3).Split("=")(1)
                dat_fullpath = textcolAr(4).Split("=")(1) & "/"
            End If
        End If

        ' All four settings must be non-empty. Otherwise flag keeps its default of False and no
        ' log row is updated.
        If (Not username = "") And (Not password = "") And (Not ftpServerIP = "") And (Not dat_fullpath = "") Then

            datFilepath = "ftp://" & ftpServerIP & "/"
            localstoragepath = Server.MapPath("~/App_Data" & "//" & file_folder & "/")

            ' IsUnderAppData is checked first, so a query-string folder or file that resolves
            ' outside App_Data never reaches the FTP helper. That case is logged as a failure, the
            ' same as a transfer error.
            If IsUnderAppData(file_folder, file_name) AndAlso Document_GetFileFromFTP(datFilepath, dat_fullpath, username, password, file_name, localstoragepath, ClsWebInventory.Documents.FTPOption.saveAsTextfile, result_text) Then

                '//*** VALIDATE FILE ***\\
                Dim file_data As FileInfo = New FileInfo(Server.MapPath("~/App_Data" & "//" & file_folder & "/" & file_name))
                ' Compares the local file's length with the size the helper reports from the
                ' server.
                Dim file_size As Long = file_data.Length
                Dim file_OnFTP As Long = Document_GetFileSizeFromFTP(datFilepath, dat_fullpath, username, password, file_name, datFilepath)

                ' On a size mismatch the transfer is repeated once, and that second result alone
                ' decides the status. Matching sizes count as success.
                If file_size <> file_OnFTP Then
                    If Document_GetFileFromFTP(datFilepath, dat_fullpath, username, password, file_name, localstoragepath, ClsWebInventory.Documents.FTPOption.saveAsTextfile, result_text) Then

                        ' log_updatedate takes the current time in Utilitys.FormatDateTime form,
                        ' and the list shows it in its update column.
                        objDB.sqlExecute("UPDATE purchasedocument_log SET log_status=1,log_updatedate=" & Utilitys.FormatDateTime(Now) & " WHERE id=" & log_id, objCnn)

                        flag = True
                    Else
                        objDB.sqlExecute("UPDATE purchasedocument_log SET log_status=99,log_updatedate=" & Utilitys.FormatDateTime(Now) & ",log_error='" & MySqlHelper.EscapeString(If(result_text, "")) & "' WHERE id=" & log_id, objCnn)
                        flag = False
                    End If
                Else
                    objDB.sqlExecute("UPDATE purchasedocument_log SET log_status=1,log_updatedate=" & Utilitys.FormatDateTime(Now) & " WHERE id=" & log_id, objCnn)
                    flag = True
                End If

            Else
                ' log_error receives result_text escaped by MySqlHelper, with Nothing turned into
                ' an empty string.
                objDB.sqlExecute("UPDATE purchasedocument_log SET log_status=99,log_updatedate=" & Utilitys.FormatDateTime(Now) & ",log_error='" & MySqlHelper.EscapeString(If(result_text, "")) & "' WHERE id=" & log_id, objCnn)
                flag = False
            End If

        End If
        Return flag
    End Function

    ''' <summary>
    ''' Single-file variant for action 2 with ordinary vendors. It reads property 1000, falling back
    ''' to 18, parses it the same way as sendDataToFTPServer, and skips the size check. When the
    ''' settings are incomplete it returns False and updates nothing.
    ''' </summary>
    Public Function sendDataToFTPServerELRARIO(ByVal file_folder As String, ByVal file_name As String, ByRef result_text As String) As Boolean
        Dim ftpServerIP As String = ""
        Dim localstoragepath As String = ""
        Dim objTable As New DataTable
        Dim datFilepath As String = ""
        Dim dat_fullpath As String = ""
        Dim username As String = ""
        Dim password As String = ""
        Dim log_id As Integer = CInt(Request.QueryString("log_id"))
        Dim value_propertyID As Integer
        Dim sqlstr As String
        value_propertyID = 1000
        Dim flag As Boolean
        sqlstr = "SELECT * FROM ProgramPropertyValue WHERE ProgramTypeID=3 AND PropertyID=" & value_propertyID & " AND KeyID=1"
        objTable = objDB.List(sqlstr, objCnn)

        If (objTable.Rows.Count = 0) Then
            value_propertyID = 18
            sqlstr = "SELECT * FROM ProgramPropertyValue WHERE ProgramTypeID=3 AND PropertyID=" & value_propertyID & " AND KeyID=1"
            objTable = objDB.List(sqlstr, objCnn)
        End If

        If objTable.Rows.Count AndAlso Not IsDBNull(objTable.Rows(0)("PropertyTextValue")) Then

            Dim text_value As String = ""
            text_value = objTable.Rows(0)("PropertyTextValue")
            Dim textcolAr As String()

            If text_value.IndexOf(",") > 0 Then
                textcolAr = text_value.Split(",")

                ftpServerIP = textcolAr(1).Split("=")(1)
                username = textcolAr(2).Split("=")(1)
                password = textcolAr(3).Split("=")(1)
                dat_fullpath = textcolAr(4).Split("=")(1) & "/"
            End If
        End If

        If (Not username = "") And (Not password = "") And (Not ftpServerIP = "") And (Not dat_fullpath = "") Then

            datFilepath = "ftp://" & ftpServerIP & "/"
            localstoragepath = Server.MapPath("~/App_Data" & "//" & file_folder & "/")

            ' A path outside App_Data and a failed transfer both mark the log row 99. In the path
            ' case the helper never runs, so the recorded error is whatever result_text held on
            ' entry.
            If IsUnderAppData(file_folder, file_name) AndAlso Document_GetFileFromFTP(datFilepath, dat_fullpath, username, password, file_name, localstoragepath, ClsWebInventory.Documents.FTPOption.saveAsTextfile, result_text) Then


                objDB.sqlExecute("UPDATE purchasedocument_log SET log_status=1,log_updatedate=" & Utilitys.FormatDateTime(Now) & " WHERE id=" & log_id, objCnn)
                flag = True
            Else
                objDB.sqlExecute("UPDATE purchasedocument_log SET log_status=99,log_updatedate=" & Utilitys.FormatDateTime(Now) & ",log_error='" & MySqlHelper.EscapeString(If(result_text, "")) & "' WHERE id=" & log_id, objCnn)
                flag = False

            End If

        End If
        Return flag
    End Function
    ''' <summary>
    ''' Variant for vendors 59 and 100276. It first derives a shop folder from the document's
    ''' template, then reads property 1001, falling back to 19. That folder is appended to the
    ''' remote path before Document_GetFileFromFTPSysaria is called.
    ''' </summary>
    Public Function sendDataToFTPServerSysaria(ByVal file_folder As String, ByVal file_name As String, ByRef result_text As String) As Boolean
        Dim ftpServerIP As String = ""
        Dim localstoragepath As String = ""
        Dim objTable As New DataTable
        Dim datFilepath As String = ""
        Dim dat_fullpath As String = ""
        Dim username As String = ""
        Dim password As String = ""
        Dim log_id As Integer = CInt(Request.QueryString("log_id"))
        Dim value_propertyID As Integer
        value_propertyID = 1001
        Dim dt_shop As DataTable
        Dim dt_master As DataTable
        Dim dt_code As DataTable
        Dim shopName = "xx"
        Dim TemplateCode As String = ""
        Dim TemplateCodeList() As String

        Dim flag As Boolean
        Try
            ' Follows the log row to its document, then to the document's template. A missing row
            ' at any step throws, and the Catch returns False with the exception message without
            ' updating the log row.
            dt_shop = objDB.List("SELECT * FROM purchasedocument_log WHERE id=" & log_id, objCnn)
            dt_master = objDB.List("SELECT documentidref,docidrefshopid FROM document WHERE documentid=" & dt_shop.Rows(0)("documentid") & " AND shopid=" & dt_shop.Rows(0)("shopid"), objCnn)
            dt_code = objDB.List("SELECT Templatecode FROM documenttemplate WHERE templateid=" & dt_master.Rows(0)("documentidref") & " AND templateshopid=" & dt_master.Rows(0)("docidrefshopid"), objCnn)
            TemplateCode = dt_code.Rows(0)("Templatecode")
            ' The shop folder is the template code up to its first underscore, so "AB_PO01" gives
            ' "AB". A code without an underscore is used whole.
            TemplateCodeList = TemplateCode.Split("_")
            shopName = TemplateCodeList(0)
        Catch ex As Exception
            result_text = ex.Message
            Return False
        End Try

        objTable = objDB.List("SELECT *  FROM ProgramPropertyValue WHERE ProgramTypeID=3 AND PropertyID=" & value_propertyID & " AND KeyID=1", objCnn)
        If (objTable.Rows.Count = 0) Then
            value_propertyID = 19
            objTable = objDB.List("SELECT *  FROM ProgramPropertyValue WHERE ProgramTypeID=3 AND PropertyID=" & value_propertyID & " AND KeyID=1", objCnn)
        End If

        If objTable.Rows.Count AndAlso Not IsDBNull(objTable.Rows(0)("PropertyTextValue")) Then

            Dim text_value As String = ""
            text_value = objTable.Rows(0)("PropertyTextValue")
            Dim textcolAr As String()

            If text_value.IndexOf(",") > 0 Then
                textcolAr = text_value.Split(",")

                ftpServerIP = textcolAr(1).Split("=")(1)
                username = textcolAr(2).Split("=")(1)
                password = textcolAr(3).Split("=")(1)
                ' The remote path gains the shop folder: path "in" with shop "AB" gives "in/AB/".
                dat_fullpath = textcolAr(4).Split("=")(1) & "/" & shopName & "/"
            End If
        End If

        If (Not username = "") And (Not password = "") And (Not ftpServerIP = "") And (Not dat_fullpath = "") Then

            datFilepath = "ftp://" & ftpServerIP & "/"
            localstoragepath = Server.MapPath("~/App_Data" & "//" & file_folder & "/")
            If IsUnderAppData(file_folder, file_name) AndAlso Document_GetFileFromFTPSysaria(datFilepath, dat_fullpath, username, password, file_name, localstoragepath, ClsWebInventory.Documents.FTPOption.saveAsTextfile, result_text) Then


                objDB.sqlExecute("UPDATE purchasedocument_log SET log_status=1,log_updatedate=" & Utilitys.FormatDateTime(Now) & " WHERE id=" & log_id, objCnn)
                flag = True
            Else
                objDB.sqlExecute("UPDATE purchasedocument_log SET log_status=99,log_updatedate=" & Utilitys.FormatDateTime(Now) & ",log_error='" & MySqlHelper.EscapeString(If(result_text, "")) & "' WHERE id=" & log_id, objCnn)
                flag = False

            End If

        End If
        Return flag
    End Function

    ''' <summary>
    ''' Resolves where App_Data//folder/file would land and accepts it only if that full path starts
    ''' with the App_Data path, ignoring case. Both sides end with a separator, so a sibling such as
    ''' App_Data2 cannot pass as a prefix. For example, folder "../bin" resolves beside App_Data and
    ''' returns False. A null file name counts as empty, so only the folder is checked. It reads
    ''' HttpContext.Current, so it works only during a request.
    ''' </summary>
    Friend Shared Function IsUnderAppData(ByVal file_folder As String, ByVal file_name As String) As Boolean
        Dim Server As HttpServerUtility = HttpContext.Current.Server
        Dim basePath As String = Path.GetFullPath(Server.MapPath("~/App_Data")).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim targetPath As String = Path.GetFullPath(Path.Combine(Server.MapPath("~/App_Data" & "//" & file_folder & "/"), If(file_name, "")))
        Return (targetPath.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar).StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Re-renders the list with the chosen date and status, using the connection opened in
    ''' Page_Load.
    ''' </summary>
    Protected Sub btn_search_Click(sender As Object, e As EventArgs) Handles btn_search.Click

        Dim result_data As String = ""

        result_data = getElectroniDataInterchange()

        results.Text = result_data

    End Sub
End Class
