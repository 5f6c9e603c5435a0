Namespace ClsWebInventory

    ' Puts the purchase documents' files on the suppliers' FTP servers.
    Public Module Documents

        Public Enum FTPOption
            saveAsTextfile
        End Enum

        ' Uploads localstoragepath & file_name to ftpRoot & path & file_name; on failure result_text holds the reason.
        Public Function Document_GetFileFromFTP(ByVal ftpRoot As String, ByVal path As String, ByVal user As String, ByVal password As String, ByVal file_name As String, ByVal localstoragepath As String, ByVal ftp_option As FTPOption, ByRef result_text As String) As Boolean
            Try
                Dim request As FtpWebRequest = FtpRequest(ftpRoot & path & Uri.EscapeDataString(file_name), user, password, WebRequestMethods.Ftp.UploadFile)
                request.UseBinary = (ftp_option <> FTPOption.saveAsTextfile)
                Dim data As Byte() = File.ReadAllBytes(localstoragepath & file_name)
                Using stream As Stream = request.GetRequestStream()
                    stream.Write(data, 0, data.Length)
                End Using
                request.GetResponse().Close()
                Return True
            Catch ex As Exception
                result_text = ex.Message
                Return False
            End Try
        End Function

        ' The size of the file on the server, read by a binary download (the server may refuse SIZE); -1 when it can't be read.
        Public Function Document_GetFileSizeFromFTP(ByVal ftpRoot As String, ByVal path As String, ByVal user As String, ByVal password As String, ByVal file_name As String, ByVal text As String) As Long
            Try
                Dim request As FtpWebRequest = FtpRequest(ftpRoot & path & Uri.EscapeDataString(file_name), user, password, WebRequestMethods.Ftp.DownloadFile)
                request.UseBinary = True
                Using response As WebResponse = request.GetResponse(), copy As New MemoryStream
                    response.GetResponseStream().CopyTo(copy)
                    Return copy.Length
                End Using
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ' As Document_GetFileFromFTP, into the shop's folder path, which is made first when it is not there.
        Public Function Document_GetFileFromFTPSysaria(ByVal ftpRoot As String, ByVal path As String, ByVal user As String, ByVal password As String, ByVal file_name As String, ByVal localstoragepath As String, ByVal ftp_option As FTPOption, ByRef result_text As String) As Boolean
            Try
                FtpRequest((ftpRoot & path).TrimEnd("/"c), user, password, WebRequestMethods.Ftp.MakeDirectory).GetResponse().Close()
            Catch ex As WebException
                ' the folder is there already, or the upload below says why not
            End Try
            Return Document_GetFileFromFTP(ftpRoot, path, user, password, file_name, localstoragepath, ftp_option, result_text)
        End Function

        Private Function FtpRequest(ByVal url As String, ByVal user As String, ByVal password As String, ByVal method As String) As FtpWebRequest
            Dim request As FtpWebRequest = CType(WebRequest.Create(url), FtpWebRequest)
            request.Credentials = New NetworkCredential(user, password)
            request.Method = method
            Return request
        End Function

    End Module

End Namespace
