Imports System.Web.Http
Imports System.Data.SqlClient
Imports System.Collections.Specialized
Imports System.IO
Imports System.Web
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Net.Mail
Imports Existco.OAuth2.Smtp

Namespace Controllers
Public Class SMSController
    Inherits ApiController

    ''' <summary>
    ''' Returns 200 with a fixed message and touches no database, so it only shows that the service
    ''' is reachable.
    ''' </summary>
    <HttpGet>
    <Route("SMS/Test")>
    Public Function Test()
        Try
            Return Ok("Test Successful!")

        Catch ex As Exception
            Return InternalServerError(ex)
        End Try
    End Function

    <HttpGet>
    <Route("SMS/TestSMSDatabase")>
    Public Function TestDatabase()
        Try
            ' Uses the SMS connection string; the endpoint below probes the IXRORIO one, so each
            ' database can be checked on its own.
            Return clstGeneral.Test(g_strConnectionStringSMS)

        Catch ex As Exception
            Return InternalServerError(ex)
        End Try
    End Function

    <HttpGet>
    <Route("SMS/TestIXRORIODatabase")>
    Public Function TestIXRORIODatabase()
        Try
            Return clstGeneral.Test(g_strConnectionStringIXRORIO)

        Catch ex As Exception
            Return InternalServerError(ex)
        End Try
    End Function

    <HttpGet>
    <Route("SMS/GetAttachedImage")>
    Public Function GetAttachedImage(ID As Guid)
        Try
            Return clstAttachments.GetAttachment(g_strConnectionStringSMS, ID)
        Catch ex As Exception
            Return InternalServerError(ex)
        End Try
    End Function

    <HttpGet>
    <Route("SMS/GetAttachedImages")>
    Public Function GetAttachedImages(OrderID As Long)
        Try
            Return clstAttachments.GetAttachments(g_strConnectionStringSMS, OrderID)
        Catch ex As Exception
            Return InternalServerError(ex)
        End Try
    End Function

    <HttpDelete>
    <Route("SMS/DeleteAttachedImage")>
    Public Function DeleteAttachedImage(ID As Guid)
        Try
            ' The folder comes from the IXRORIO configuration while the attachment record lives in
            ' the SMS database; both are handed to DeleteAttachment.
            Dim folder As String = clstGeneral.ConfigValue(g_strConnectionStringIXRORIO, "OrderAttachmentFolder")
            Return clstAttachments.DeleteAttachment(g_strConnectionStringSMS, ID, folder)
        Catch ex As Exception
            Return InternalServerError(ex)
        End Try
    End Function

    <HttpPost>
    <Route("SMS/AttachImage")>
    Public Function AttachImage()
        ' Errors are stored in ErrorException on this result instead of producing an HTTP 500, so
        ' callers always get a normal response and must check that field.
        Dim ar As New ApiResult
        Try

            ' The raw body is read and parsed as JSON by hand rather than through parameter
            ' binding; an empty or malformed body throws, and the exception ends up in ar.
            Dim postedStream As Stream = HttpContext.Current.Request.InputStream
            Dim sr = New StreamReader(postedStream)
            Dim json = sr.ReadToEnd()
            Dim obj As Attachments = JsonConvert.DeserializeObject(Of Attachments)(json)


            Using con As New SqlConnection(g_strConnectionStringSMS)
                con.Open()
                Try
                    Dim folder As String = clstGeneral.ConfigValue(g_strConnectionStringIXRORIO, "OrderAttachmentFolder")

                    ' Checked before any file is written, so a missing setting leaves neither a
                    ' file nor a row behind.
                    If String.IsNullOrWhiteSpace(folder) Then
                        Throw (New Exception("Config Not Set: OrderAttachmentFolder"))
                    End If

                    ' File.Create overwrites a file of the same name. The file is written before
                    ' the row is inserted, so InsertAttachment runs only once the data is on disk.
                    Using newFile As FileStream = System.IO.File.Create(AttachmentFilePath(folder, obj.FileName))
                        newFile.Write(obj.FileData, 0, obj.FileData.Length)
                        newFile.Close()
                    End Using

                    clstAttachments.InsertAttachment(con, obj)
                    ' AttachmentID is read only after InsertAttachment has been given obj.
                    ar.Result = obj.AttachmentID
                Finally
                    con.Close()
                End Try

            End Using

        Catch ex As Exception
            ar.ErrorException = ex

        End Try
        Return ar
    End Function

    ''' <summary>
    ''' Resolves fileName inside folder and rejects any name that resolves outside it. For folder
    ''' C:\Att and fileName ..\x.jpg, baseFull is C:\Att\ and fullPath is C:\x.jpg, which fails the
    ''' prefix test and throws.
    ''' </summary>
    Private Shared Function AttachmentFilePath(folder As String, fileName As String) As String
        Dim baseFull As String = System.IO.Path.GetFullPath(folder)
        ' The trailing separator stops a sibling path such as C:\Att2\x.jpg from passing the
        ' prefix test against C:\Att.
        If Not baseFull.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            baseFull &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim fullPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(baseFull, fileName))
        If Not fullPath.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid file name: " & fileName)
        End If
        Return fullPath
    End Function

    <HttpPost>
    <Route("SMS/SendNoProductEmail")>
    Public Async Function SendNoProductEmail() As System.Threading.Tasks.Task(Of Object)
        Try

            Dim errorString As String = ""
            Dim retDic As New Dictionary(Of String, Object)

            Dim nvcParams As NameValueCollection = HttpContext.Current.Request.Params

            ' Request.Params merges the query string, form fields, cookies and server variables,
            ' so the four values may come from any of them; And evaluates all four checks even
            ' after one fails.
            If nvcParams.AllKeys.Contains("SmtpFrom") And nvcParams.AllKeys.Contains("To") And nvcParams.AllKeys.Contains("Subject") And nvcParams.AllKeys.Contains("Message") Then

                Dim Recipient As String = nvcParams.Item("To")
                Dim From As String = nvcParams.Item("SmtpFrom")
                Dim Subject As String = nvcParams.Item("Subject")
                Dim Message As String = nvcParams.Item("Message")

                Dim eml As New MailMessage

                ' MailAddress throws on a malformed address, and the Catch below turns that into a
                ' 500.
                eml.From = New MailAddress(From)
                eml.Subject = Subject
                eml.Body = Message
                eml.To.Add(New MailAddress(Recipient))

                ' The send is awaited inside the Try, so a failed send also ends in the Catch
                ' instead of reporting success.
                Await SmtpEmail.SendAsync(eml)

                retDic.Add("Result", "Email Successful")

            Else
                errorString = "Parameters missing!"

            End If

            ' Error is always added and is empty on success, so a successful reply carries both
            ' keys while a failed parameter check carries only Error.
            retDic.Add("Error", errorString)

            Return retDic

        Catch ex As Exception
            Return InternalServerError(ex)
        End Try
    End Function

End Class
End Namespace
