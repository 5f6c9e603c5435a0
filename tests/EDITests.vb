' Jobs of EDI.aspx and DownloadFile.aspx, through HTTP against the site that start.sh serves.
Public Class EDITests
    Implements IClassFixture(Of FtpServer)

    Const Site As String = "http://127.0.0.1:8080/"
    Const Database As String = "server=127.0.0.1;database=edi;uid=edi;pwd=edi"
    ''' <summary>
    ''' Resolves from the test binaries' folder up to src/App_Data, the folder the site under test
    ''' reads, so files written here are the ones EDI.aspx lists and DownloadFile.aspx serves.
    ''' </summary>
    Private Shared ReadOnly AppData As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/App_Data"))
    Private ReadOnly ftpServer As FtpServer

    Public Sub New(ftpServer As FtpServer)
        Me.ftpServer = ftpServer
        ' xUnit builds a new instance for each test, so INSERT IGNORE lets the same vendor rows be
        ' added again without a duplicate-key failure.
        Sql("INSERT IGNORE INTO vendors VALUES (161, 'Head Office'), (200, 'Branch Supplier'), (59, 'Sysaria')")
        ' Each test resets all five settings to the server's password, because some tests set a
        ' wrong password or delete settings 1000 and 18; REPLACE restores those rows.
        For Each setting In {17, 1000, 18, 1001, 19}
            SetFtp(setting, "secret")
        Next
    End Sub

    ' --- helpers ---

    Private Shared Function Sql(text As String, ParamArray values As Object()) As Object
        ' Each call opens its own connection, and values bind by position as @p0, @p1 and so on;
        ' ExecuteScalar gives the first column of the first row, or Nothing for statements that
        ' return no rows.
        Using cnn As New MySqlConnection(Database), cmd As New MySqlCommand(text, cnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cnn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' An FTP setting row; its path is p<PropertyID>, but ho for 17 and sy for 1001 and 19.
    Private Shared Sub SetFtp(propertyId As Integer, password As String)
        ' For example, 17 gives ho, 1001 and 19 give sy, and 1000 gives p1000; these match the
        ' folders FtpServer creates under its root.
        Dim folder As String = If(propertyId = 17, "ho", If(propertyId = 1001 OrElse propertyId = 19, "sy", "p" & propertyId))
        Sql("REPLACE INTO ProgramPropertyValue VALUES (3, @p0, 1, @p1)", propertyId, "supplier,ip=127.0.0.1:2121,user=edi,pass=" & password & ",path=" & folder)
    End Sub

    ' A log row with its files in App_Data/<new folder>/, the header named number & head; returns its document number.
    Private Shared Function AddLog(vendor As Integer, logDate As Date, Optional status As Integer = 0, Optional documentid As Integer = 0, Optional head As String = "_H.txt") As String
        ' Ten hex digits of a new GUID keep each number distinct across tests and runs; the number
        ' also names the log's folder.
        Dim number As String = "PO-" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Directory.CreateDirectory(Path.Combine(AppData, number))
        File.WriteAllText(Path.Combine(AppData, number, number & head), "head " & number & vbCrLf)
        File.WriteAllText(Path.Combine(AppData, number, number & "_D.txt"), "detail " & number & vbCrLf)
        ' @p2 fills both document_number and file_folder, and the fixed 2000-01-01 update date
        ' lets tests see whether a send stamped the row.
        Sql("INSERT INTO purchasedocument_log (documentid, shopid, supplier_id, document_number, file_head, file_details, file_folder, log_date, log_updatedate, log_status) " &
            "VALUES (@p0, 1, @p1, @p2, @p3, @p4, @p2, @p5, '2000-01-01', @p6)", documentid, vendor, number, number & head, number & "_D.txt", logDate, status)
        Return number
    End Function

    ''' <summary>
    ''' The column name is pasted into the SQL text, so callers pass only literal column names.
    ''' </summary>
    Private Shared Function Field(number As String, column As String) As Object
        Return Sql("SELECT " & column & " FROM purchasedocument_log WHERE document_number=@p0", number)
    End Function

    Private Shared Function GetPage(address As String) As String
        Using client As New WebClient With {.Encoding = Text.Encoding.UTF8}
            Return client.DownloadString(Site & address)
        End Using
    End Function

    ' Posts the page's form back with the hidden fields it carries and the given choices.
    Private Shared Function PostBack(page As String, ParamArray fields As String()) As String
        Dim form As New Specialized.NameValueCollection
        ' Copies the rendered ASP.NET hidden inputs (names starting with two underscores); the
        ' pattern depends on the attributes appearing in the order name, id, value.
        For Each hidden As Match In Regex.Matches(page, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            form(hidden.Groups(1).Value) = hidden.Groups(2).Value
        Next
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Using client As New WebClient
            Return Text.Encoding.UTF8.GetString(client.UploadValues(Site & "EDI.aspx", form))
        End Using
    End Function

    Private Shared Function Search(logDate As Date, status As Integer) As String
        ' The date parts are posted as plain numbers, matching the Values of the date lists; the
        ' btn_search pair makes the post count as a click on the search button.
        Return PostBack(GetPage("EDI.aspx"), "RdoDocs_DdlDay", logDate.Day, "RdoDocs_DdlMonth", logDate.Month,
                        "RdoDocs_DdlYear", logDate.Year, "ddl_status", status, "btn_search", "Search")
    End Function

    ' Follows the send link of the listed row of the document, as its user would.
    Private Shared Function Send(number As String, listedOn As Date, Optional folder As String = Nothing) As String
        ' Takes the first EDI.aspx action link whose file_folder is this number, from a search for
        ' status 0 on that date; an empty match fails the test before anything is sent.
        Dim link As String = Regex.Match(Search(listedOn, 0), "href=""(EDI\.aspx\?action=[^""]*file_folder=" & number & "[^""]*)""").Groups(1).Value
        Assert.NotEqual("", link)
        ' Swapping file_folder lets a test request a folder outside App_Data, as with ..%2F below.
        If folder IsNot Nothing Then link = link.Replace("file_folder=" & number, "file_folder=" & folder)
        Return GetPage(link)
    End Function

    Private Function OnServer(ParamArray parts As String()) As Boolean
        ' For example, ("ho", "PO-x_H.txt") checks Root/ho/PO-x_H.txt.
        Return File.Exists(Path.Combine({ftpServer.Root}.Concat(parts).ToArray()))
    End Function

    ' --- the list ---

    <Fact>
    Public Sub OpeningThePageListsTodaysNewLogs()
        Dim headOffice As String = AddLog(161, Today)
        Dim branch As String = AddLog(200, Today)
        Dim sent As String = AddLog(200, Today, 1)

        Dim page As String = GetPage("EDI.aspx")

        ' Within the day list, before its closing select tag, the selected option must be today's
        ' day; the tempered pattern keeps the match from running into another list.
        Assert.Matches("id=""RdoDocs_DdlDay"">(?:(?!</select>)[\s\S])*<option selected=""selected"" value=""" & Today.Day & """>", page)
        Assert.Matches("<option selected=""selected"" value=""0"">", page)
        Assert.Contains(">" & headOffice & "_H.txt</a>", page)
        Assert.Contains(">" & headOffice & "_D.txt</a>", page)
        ' Head office vendor 161 is linked with action=1 and branch vendor 200 with action=2.
        Assert.Matches("action=1&log_id=\d+&file_header=" & headOffice & "_H.txt", page)
        Assert.Matches("action=2&log_id=\d+&file_header=" & branch & "_H.txt", page)
        ' The opening page lists status 0 only, so the status 1 log is absent.
        Assert.DoesNotContain(sent, page)
    End Sub

    <Fact>
    Public Sub SearchListsTheChosenDatesLogs()
        ' A day in the previous year is never today, so today's log must not appear.
        Dim earlier As New Date(Today.Year - 1, 3, 7)
        Dim old As String = AddLog(200, earlier)
        Dim todays As String = AddLog(200, Today)

        Dim page As String = Search(earlier, 0)

        Assert.Contains("<td>" & old & "</td>", page)
        Assert.DoesNotContain(todays, page)
    End Sub

    <Fact>
    Public Sub ChoosingAStatusPostsBackAndListsThatStatus()
        Dim failed As String = AddLog(200, Today, 99)
        Dim fresh As String = AddLog(200, Today)

        ' Setting __EVENTTARGET to ddl_status imitates the list's own postback, without the search
        ' button.
        Dim page As String = PostBack(GetPage("EDI.aspx"), "__EVENTTARGET", "ddl_status", "RdoDocs_DdlDay", Today.Day,
                                      "RdoDocs_DdlMonth", Today.Month, "RdoDocs_DdlYear", Today.Year, "ddl_status", "99")

        Assert.Contains("<td>" & failed & "</td>", page)
        Assert.Contains("crossbl.gif", page)
        Assert.DoesNotContain(fresh, page)
    End Sub

    <Fact>
    Public Sub AllStatusesListEveryLog_AndAnImpossibleDateListsNothing()
        Dim day As New Date(Today.Year - 1, 2, 28)
        Dim logs As String() = {AddLog(200, day, 0), AddLog(200, day, 1), AddLog(161, day, 99)}

        Dim all As String = Search(day, -1)
        For Each number As String In logs
            Assert.Contains("<td>" & number & "</td>", all)
        Next
        ' February 31 is not a date, so the results span comes back empty.
        Assert.Contains("<span id=""results""></span>", PostBack(all, "RdoDocs_DdlDay", "31", "RdoDocs_DdlMonth", "2",
                                                                  "RdoDocs_DdlYear", day.Year, "ddl_status", "-1", "btn_search", "Search"))
    End Sub

    ' --- sending ---

    <Fact>
    Public Sub HeadOfficeSendPutsBothFilesUnderItsPathAndMarksTheLogSent()
        Dim number As String = AddLog(161, Today)

        Assert.Contains("alert('!! ระบบส่งข้อมูลเรียบร้อยแล้ว')", Send(number, Today))

        Assert.True(OnServer("ho", number & "_H.txt"))
        Assert.True(OnServer("ho", number & "_D.txt"))
        Assert.Equal(1, Field(number, "log_status"))
        ' An update year past 2000 shows the send stamped the row, which AddLog seeded at
        ' 2000-01-01.
        Assert.True(CDate(Field(number, "log_updatedate")).Year > 2000)

        Dim headerMissing As String = AddLog(161, Today)
        ' With the header file gone, the send fails and the log goes to status 99.
        File.Delete(Path.Combine(AppData, headerMissing, headerMissing & "_H.txt"))
        Assert.Contains("alert('!! ระบบส่งข้อมูลไม่สำเสร็จ", Send(headerMissing, Today))
        Assert.Equal(99, Field(headerMissing, "log_status"))
    End Sub

    <Fact>
    Public Sub BranchSendUsesSetting1000_ElseSetting18()
        ' A header name with spaces, & and # must arrive under its literal name; only the header
        ' is uploaded, not the detail file.
        Dim first As String = AddLog(200, Today, head:=" A&B #1.txt")
        Send(first, Today)
        Assert.True(OnServer("p1000", first & " A&B #1.txt"))
        Assert.False(OnServer("p1000", first & "_D.txt"))
        Assert.Equal(1, Field(first, "log_status"))

        ' Once setting 1000 is gone, the branch send falls back to setting 18, whose folder is
        ' p18.
        Sql("DELETE FROM ProgramPropertyValue WHERE PropertyID=1000")
        Dim second As String = AddLog(200, Today)
        Send(second, Today)
        Assert.True(OnServer("p18", second & "_H.txt"))
    End Sub

    <Fact>
    Public Sub SysariaSendPutsTheHeaderIntoTheShopsFolder()
        ' A random id keeps the document rows from clashing between runs; the test expects the
        ' upload in sy/SHOP<id>, the name of the template before _PO.
        Dim documentid As Integer = New Random().Next(1, 1000000)
        Dim shop As String = "SHOP" & documentid
        Sql("INSERT INTO document VALUES (@p0, 1, @p0, 2)", documentid)
        Sql("INSERT INTO documenttemplate VALUES (@p0, 2, @p1)", documentid, shop & "_PO")
        Dim number As String = AddLog(59, Today, 0, documentid)

        Send(number, Today)

        Assert.True(OnServer("sy", shop, number & "_H.txt"))
        Assert.Equal(1, Field(number, "log_status"))
    End Sub

    <Fact>
    Public Sub FailedSendsAreMarkedOrLeftAlone()
        ' A wrong password makes the server answer 530; that message appears in the alert and is
        ' stored in log_error.
        SetFtp(1000, "wrong")
        Dim refused As String = AddLog(200, Today)
        Assert.Contains("alert('!! ระบบส่งข้อมูลไม่สำเสร็จ The remote server returned an error: (530)", Send(refused, Today))
        Assert.Equal(99, Field(refused, "log_status"))
        Assert.Contains("530", CStr(Field(refused, "log_error")))

        Dim outside As String = AddLog(161, Today)
        ' A folder of ..%2F must fail the log with 99 and upload nothing.
        Send(outside, Today, "..%2F")
        Assert.Equal(99, Field(outside, "log_status"))
        Assert.False(OnServer("ho", outside & "_H.txt"))

        ' With neither setting, the alert gives no reason and the log keeps status 0 and its
        ' seeded 2000-01-01 update date.
        Sql("DELETE FROM ProgramPropertyValue WHERE PropertyID IN (1000, 18)")
        Dim unset As String = AddLog(200, Today)
        Assert.Contains("alert('!! ระบบส่งข้อมูลไม่สำเสร็จ ')", Send(unset, Today))
        Assert.Equal(0, Field(unset, "log_status"))
        Assert.Equal(New Date(2000, 1, 1), Field(unset, "log_updatedate"))
    End Sub

    ' --- downloads ---

    <Fact>
    Public Sub ListedFileDownloads_AndANameLeavingAppDataIsNotFound()
        Dim number As String = AddLog(200, Today, head:=" A&B #1.txt")
        Dim page As String = GetPage("EDI.aspx")
        ' The page HTML-encodes the ampersand of the file name as &amp;.
        Assert.Contains(">" & number & " A&amp;B #1.txt</a>", page)
        Dim link As String = Regex.Match(page, "href=""(DownloadFile\.aspx\?[^""]*file_folder=" & number & ")""").Groups(1).Value

        Using client As New WebClient
            Assert.Equal(File.ReadAllBytes(Path.Combine(AppData, number, number & " A&B #1.txt")), client.DownloadData(Site & link))
            ' WebClient throws a WebException on a non-success status, and its response must carry
            ' 404.
            Dim refused = Assert.Throws(Of WebException)(Function() client.DownloadData(Site & "DownloadFile.aspx?file_name=Web.config&file_folder=..%2F"))
            Assert.Equal(HttpStatusCode.NotFound, CType(refused.Response, HttpWebResponse).StatusCode)
        End Using
    End Sub

End Class
