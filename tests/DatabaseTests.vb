Imports Newtonsoft.Json.Linq

''' <summary>The database checks and the order attachments, through the SQL Server stand-in.</summary>
Public Class DatabaseTests
    Public Shared Sub SmsDatabaseCheck()
        Check.Equal("""1""", Service.Call200(HttpMethod.Get, "SMS/TestSMSDatabase"))
    End Sub

    Public Shared Sub IxrorioDatabaseCheck()
        Check.Equal("""1""", Service.Call200(HttpMethod.Get, "SMS/TestIXRORIODatabase"))
    End Sub

    ''' <summary>
    ''' Posts one attachment as JSON with a new random AttachmentID, FileType jpg, FileIndex 2, a
    ''' fixed CreatedDate and the bytes as Base64. It returns the parsed answer with the sent body
    ''' added under "Sent" so callers can compare fields. Because Service.Json demands status 200,
    ''' failures are read from the answer's ErrorException rather than from the status.
    ''' </summary>
    Private Shared Function Attach(strOrder As String, strFileName As String, data As Byte(), Optional strType As String = "Order") As JToken
        Dim body As New JObject From {
            {"AttachmentID", Guid.NewGuid()}, {"TransactionType", strType}, {"TransactionID", strOrder},
            {"FileName", strFileName}, {"FileType", "jpg"}, {"FileIndex", 2}, {"CreatedDate", New DateTime(2026, 12, 1, 8, 30, 15)},
            {"FileData", Convert.ToBase64String(data)}}
        Dim result = Service.Json(HttpMethod.Post, "SMS/AttachImage", New StringContent(body.ToString(), Text.Encoding.UTF8, "application/json"))
        result("Sent") = body
        Return result
    End Function

    ''' <summary>
    ''' Creates the folder and points OrderAttachmentFolder at it; each test that stores a file
    ''' calls this first because AttachImageErrors removes that key.
    ''' </summary>
    Private Shared Sub UseAttachmentFolder()
        IO.Directory.CreateDirectory(Service.AttachmentFolder)
        Service.SetConfig("OrderAttachmentFolder", Service.AttachmentFolder)
    End Sub

    Public Shared Sub AttachImageStoresFileAndRow()
        UseAttachmentFolder()
        Dim strName = Guid.NewGuid().ToString() & ".jpg"
        ' The file written into the folder must hold exactly these bytes, so "1,2,3,250" is
        ' expected after the Base64 round trip.
        Dim result = Attach("7001", strName, {1, 2, 3, 250})
        Check.That(result("ErrorException").Type = JTokenType.Null, result.ToString())
        ' On success Result carries the AttachmentID that was sent.
        Check.Equal(CStr(result("Sent")("AttachmentID")), CStr(result("Result")))
        Check.Equal("1,2,3,250", String.Join(",", IO.File.ReadAllBytes(IO.Path.Combine(Service.AttachmentFolder, strName))))
        Check.Equal(strName, CStr(Service.Json(HttpMethod.Get, "SMS/GetAttachedImage?ID=" & CStr(result("Result")))("FileName")))
    End Sub

    Public Shared Sub AttachImageErrors()
        ' Nothing deletes the key, and the service reports the unset key in
        ' ErrorException.Message.
        Service.SetConfig("OrderAttachmentFolder", Nothing)
        Check.Equal("Config Not Set: OrderAttachmentFolder", CStr(Attach("7002", "a.jpg", {1})("ErrorException")("Message")))

        UseAttachmentFolder()
        ' A name starting with "../" must be refused; the check below resolves folder/../name to
        ' the parent run folder and requires that no file appeared there.
        Dim strName = "../" & Guid.NewGuid().ToString() & ".jpg"
        Check.Equal("Invalid file name: " & strName, CStr(Attach("7002", strName, {1})("ErrorException")("Message")))
        Check.That(Not IO.File.Exists(IO.Path.Combine(Service.AttachmentFolder, strName)), "nothing written outside the folder")
    End Sub

    Public Shared Sub GetAttachedImageReadsRow()
        UseAttachmentFolder()
        Dim result = Attach("7003", Guid.NewGuid().ToString() & ".jpg", {9})
        ' The ID is upper-cased to show that the lookup does not depend on the letter case of the
        ' GUID.
        Dim row = Service.Json(HttpMethod.Get, "SMS/GetAttachedImage?ID=" & CStr(result("Result")).ToUpperInvariant())
        Dim sent = result("Sent")
        ' Every sent field except FileData must come back equal when both sides are turned into
        ' strings, e.g. FileIndex 2 gives "2" on both sides.
        For Each strField In {"AttachmentID", "TransactionType", "TransactionID", "FileName", "FileType", "FileIndex", "CreatedDate"}
            Check.Equal(CStr(sent(strField)), CStr(row(strField)), strField)
        Next
        ' A single-row read leaves FileData null, and an ID that matches no row answers 200 with a
        ' JSON null.
        Check.Equal(JTokenType.Null, row("FileData").Type)
        Check.Equal(JTokenType.Null, Service.Json(HttpMethod.Get, "SMS/GetAttachedImage?ID=" & Guid.NewGuid().ToString()).Type)
    End Sub

    Public Shared Sub GetAttachedImagesListsOrder()
        UseAttachmentFolder()
        ' Ticks modulo 1,000,000,000 gives a number of at most nine digits that earlier runs are
        ' unlikely to have used, so the order starts with no attachments.
        Dim strOrder = CStr(DateTime.UtcNow.Ticks Mod 1000000000)
        ' Both lists are sorted so the comparison ignores the order in which the service returns
        ' rows.
        Dim ids = {Attach(strOrder, Guid.NewGuid().ToString() & ".jpg", {1}), Attach(strOrder, Guid.NewGuid().ToString() & ".jpg", {2})}.Select(Function(r) CStr(r("Result"))).OrderBy(Function(s) s)
        ' another type's TransactionID that is no number does not break the list
        Attach("INV-" & strOrder, Guid.NewGuid().ToString() & ".jpg", {3}, "Invoice")
        Dim rows = Service.Json(HttpMethod.Get, "SMS/GetAttachedImages?OrderID=" & strOrder)
        Check.Equal(String.Join(",", ids), String.Join(",", rows.Select(Function(r) CStr(r("AttachmentID"))).OrderBy(Function(s) s)))
        ' Twelve digits can never come from the modulo above, so this order has no rows and the
        ' answer is an empty JSON array.
        Check.Equal("[]", Service.Call200(HttpMethod.Get, "SMS/GetAttachedImages?OrderID=999999999999"))
    End Sub

    Public Shared Sub DeleteAttachedImageRemovesFileAndRow()
        UseAttachmentFolder()
        Dim strName = Guid.NewGuid().ToString() & ".jpg"
        Dim strId = CStr(Attach("7004", strName, {5})("Result"))
        ' Deleting an existing row answers true; the same ID a second time answers false because
        ' the row is gone.
        Check.Equal("true", Service.Call200(HttpMethod.Delete, "SMS/DeleteAttachedImage?ID=" & strId))
        Check.That(Not IO.File.Exists(IO.Path.Combine(Service.AttachmentFolder, strName)), "file deleted")
        Check.Equal(JTokenType.Null, Service.Json(HttpMethod.Get, "SMS/GetAttachedImage?ID=" & strId).Type)
        Check.Equal("false", Service.Call200(HttpMethod.Delete, "SMS/DeleteAttachedImage?ID=" & strId))
    End Sub

    ' Runs last in this class: stops the stand-in, then starts it again
    Public Shared Sub UnreachableDatabaseIs500()
        ' The file holds the PID of the database server process started by start.sh; killing it
        ' and waiting half a second leaves both database checks unable to connect.
        Dim strPidFile = IO.Path.Combine(Service.RepoRoot, "run", "servers.pid")
        Diagnostics.Process.GetProcessById(CInt(IO.File.ReadAllText(strPidFile).Trim())).Kill()
        Threading.Thread.Sleep(500)
        Try
            For Each strPath In {"SMS/TestSMSDatabase", "SMS/TestIXRORIODatabase"}
                Dim response = Service.Send(HttpMethod.Get, strPath)
                Check.Equal(500, CInt(response.StatusCode), strPath)
                ' The error body names the SQL client exception type in its ExceptionType field.
                Check.Equal("System.Data.SqlClient.SqlException", CStr(JToken.Parse(response.Content.ReadAsStringAsync().Result)("ExceptionType")))
            Next
        Finally
            ' Restarting in Finally gives later tests a running database even when a check above
            ' throws; WaitForExit blocks until the script returns.
            Diagnostics.Process.Start("bash", IO.Path.Combine(Service.RepoRoot, "start.sh") & " stubs").WaitForExit()
        End Try
        ' pooled connections to the old stand-in fail once
        For i = 1 To 3
            ' Up to three rounds of both checks let each endpoint use up a broken pooled
            ' connection; the loop ends early once both answer with success.
            If Service.Send(HttpMethod.Get, "SMS/TestSMSDatabase").IsSuccessStatusCode AndAlso Service.Send(HttpMethod.Get, "SMS/TestIXRORIODatabase").IsSuccessStatusCode Then Exit For
        Next
    End Sub
End Class
