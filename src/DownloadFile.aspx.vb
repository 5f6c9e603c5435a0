Partial Public Class Inventory_DownloadFile
    Inherits System.Web.UI.Page

#Region "Page Load"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '//*** SEND A LOG'S FILE FROM App_Data/<file_folder>/ ***\\
        Dim file_name As String = Request.QueryString("file_name")
        Dim file_folder As String = Request.QueryString("file_folder")
        ' Folder and name come straight from the query string, so the check below decides what may
        ' be sent.
        Dim file_path As String = Server.MapPath("~/App_Data" & "//" & file_folder & "/" & file_name)

        ' A failed IsUnderAppData check or a missing file gets a bare 404; the tests expect this
        ' for Web.config with file_folder=..%2F.
        If Not Inventory_EDI.IsUnderAppData(file_folder, file_name) OrElse Not File.Exists(file_path) Then
            Response.StatusCode = 404
            Response.SuppressContent = True
            Return
        End If

        Response.ContentType = "application/octet-stream"
        Response.AddHeader("Content-Disposition", "attachment; filename=" & Path.GetFileName(file_path))
        ' TransmitFile sends the file from disk without buffering it, and the attachment header
        ' makes the browser save it.
        Response.TransmitFile(file_path)
    End Sub
#End Region

End Class
