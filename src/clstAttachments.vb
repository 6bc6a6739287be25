' Reads, inserts and deletes rows of the Attachments table and turns each row into an Attachments
' object. Most operations come in pairs. One overload takes an already open SqlConnection and runs
' a single parameterized command on it. The other takes a connection string, opens a connection,
' calls the first overload and closes the connection in a Finally block. Every reader maps columns
' by name and replaces NULLs with fixed defaults, and the file-and-row delete looks the row up
' first to learn the stored file name, removes that file, and only then deletes the row.
Imports System.Data.SqlClient

''' <summary>
''' Holds only Shared functions and no fields, so no state carries over between calls; each call
''' uses the caller's connection or builds a fresh one from the connection string.
''' </summary>
Public Class clstAttachments
    ''' <summary>
    ''' Looks up one attachment by key on a connection the caller has opened and still owns, and
    ''' leaves it open. Returns Nothing when no row matches.
    ''' </summary>
    Friend Shared Function GetAttachment(ByVal scConnection As SqlClient.SqlConnection, ByVal gID As System.Guid) As Attachments
        Dim strSQL As String
        Dim aAttachment As Attachments = Nothing

        ' The mapping below finds columns by name through GetOrdinal, so the column order that
        ' SELECT * returns does not matter. All seven names must exist, though, or GetOrdinal
        ' throws IndexOutOfRangeException.
        strSQL = "SELECT * FROM [Attachments] WHERE [AttachmentID] = @AttachmentID"
        Using scCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQL, scConnection)
            ' The Guid parameter is inferred as uniqueidentifier, so it compares directly against
            ' the key column with no string conversion.
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@AttachmentID", gID))
            Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()
                ' When nothing matches, the loop never runs and aAttachment keeps its initial
                ' Nothing, which the string overload and both file-deleting methods rely on to
                ' detect a missing row.
                If drReader.HasRows Then
                    ' Each Read overwrites aAttachment, so if more than one row carried the same
                    ' ID, the last row read would be the one returned.
                    While drReader.Read()
                        ' NULL columns fall back to defaults: Guid.Empty for the ID, an empty
                        ' string for text, -1 for FileIndex and the current local time for
                        ' CreatedDate. A row whose FileIndex is NULL comes back with FileIndex =
                        ' -1, which stays distinct from a stored index of 0. GetInt32 needs
                        ' FileIndex to be an int column, since the reader does not convert other
                        ' numeric types.
                        aAttachment = New Attachments With {
                        .AttachmentID = If(drReader.IsDBNull(drReader.GetOrdinal("AttachmentID")), Guid.Empty, drReader.GetGuid(drReader.GetOrdinal("AttachmentID"))),
                        .TransactionType = If(drReader.IsDBNull(drReader.GetOrdinal("TransactionType")), "", drReader.GetString(drReader.GetOrdinal("TransactionType"))),
                        .TransactionID = If(drReader.IsDBNull(drReader.GetOrdinal("TransactionID")), "", drReader.GetString(drReader.GetOrdinal("TransactionID"))),
                        .FileName = If(drReader.IsDBNull(drReader.GetOrdinal("FileName")), "", drReader.GetString(drReader.GetOrdinal("FileName"))),
                        .FileType = If(drReader.IsDBNull(drReader.GetOrdinal("FileType")), "", drReader.GetString(drReader.GetOrdinal("FileType"))),
                        .FileIndex = If(drReader.IsDBNull(drReader.GetOrdinal("FileIndex")), -1, drReader.GetInt32(drReader.GetOrdinal("FileIndex"))),
                        .CreatedDate = If(drReader.IsDBNull(drReader.GetOrdinal("CreatedDate")), Date.Now, drReader.GetDateTime(drReader.GetOrdinal("CreatedDate")))}
                    End While
                End If
            End Using
        End Using
        Return aAttachment
    End Function

    ''' <summary>
    ''' For callers without an open connection. It opens one just for this lookup and returns
    ''' exactly what the connection overload returns, including Nothing for no match.
    ''' </summary>
    Friend Shared Function GetAttachment(ByVal strSqlConnection As String, ByVal gID As System.Guid) As Attachments
        Dim aAttachment As Attachments = Nothing

        Using scConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSqlConnection)
            scConnection.Open()
            Try
                ' Open must have succeeded before this call, because the inner overload executes
                ' its command without checking the connection state.
                aAttachment = GetAttachment(scConnection, gID)
            Finally
                ' Close runs even when the query throws, and the Using block then disposes the
                ' connection too, so the exception reaches the caller with the connection already
                ' released.
                scConnection.Close()
            End Try
        End Using

        Return aAttachment

    End Function

    ''' <summary>
    ''' Returns every attachment whose TransactionID equals the given order number. With no match
    ''' the list is empty, never Nothing, because it is created before the query runs.
    ''' </summary>
    Friend Shared Function GetAttachments(ByVal scConnection As SqlClient.SqlConnection, ByVal lngOrderID As Long) As List(Of Attachments)
        Dim aList As New List(Of Attachments)
        Dim strSQL As String
        Dim aAttachment As Attachments

        ' There is no ORDER BY, so the row order is not fixed by this query; sort by FileIndex
        ' afterwards if order matters. The match is a string comparison, so order 1042 finds a
        ' stored "1042" but not "01042".
        strSQL = "SELECT * FROM [Attachments] WHERE [TransactionID] = @OrderID"
        Using scCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQL, scConnection)
            ' TransactionID is a string column, so the order ID is sent as a string: compared with a
            ' number, SQL Server would convert every stored TransactionID to bigint.
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@OrderID", lngOrderID.ToString()))
            Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()
                If drReader.HasRows Then
                    ' Unlike the single lookup, each row here becomes its own object and is kept,
                    ' so three matching rows give a list of three.
                    While drReader.Read()
                        ' The NULL defaults are the same as in GetAttachment, so a NULL
                        ' CreatedDate shows up as the moment of this read rather than a stored
                        ' time.
                        aAttachment = New Attachments With {
                        .AttachmentID = If(drReader.IsDBNull(drReader.GetOrdinal("AttachmentID")), Guid.Empty, drReader.GetGuid(drReader.GetOrdinal("AttachmentID"))),
                        .TransactionType = If(drReader.IsDBNull(drReader.GetOrdinal("TransactionType")), "", drReader.GetString(drReader.GetOrdinal("TransactionType"))),
                        .TransactionID = If(drReader.IsDBNull(drReader.GetOrdinal("TransactionID")), "", drReader.GetString(drReader.GetOrdinal("TransactionID"))),
                        .FileName = If(drReader.IsDBNull(drReader.GetOrdinal("FileName")), "", drReader.GetString(drReader.GetOrdinal("FileName"))),
                        .FileType = If(drReader.IsDBNull(drReader.GetOrdinal("FileType")), "", drReader.GetString(drReader.GetOrdinal("FileType"))),
                        .FileIndex = If(drReader.IsDBNull(drReader.GetOrdinal("FileIndex")), -1, drReader.GetInt32(drReader.GetOrdinal("FileIndex"))),
                        .CreatedDate = If(drReader.IsDBNull(drReader.GetOrdinal("CreatedDate")), Date.Now, drReader.GetDateTime(drReader.GetOrdinal("CreatedDate")))}
                        aList.Add(aAttachment)
                    End While
                End If
            End Using
        End Using
        Return aList
    End Function

    ''' <summary>
    ''' Opens a connection just for this query and hands back the list built by the connection
    ''' overload.
    ''' </summary>
    Friend Shared Function GetAttachments(ByVal strSqlConnection As String, ByVal lngOrderID As Long) As List(Of Attachments)
        Dim aList As New List(Of Attachments)

        Using scConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSqlConnection)
            scConnection.Open()
            Try
                ' The empty list created above is replaced by the inner call's list. If that call
                ' throws, the exception passes through after Finally has closed the connection.
                aList = GetAttachments(scConnection, lngOrderID)
            Finally
                scConnection.Close()
            End Try
        End Using

        Return aList
    End Function

    ''' <summary>
    ''' Inserts a row without an AttachmentID, leaving that column to the table's default. The
    ''' OUTPUT clause returns the row as stored in the same round trip, so the caller gets the new
    ''' key without a second query.
    ''' </summary>
    Friend Shared Function InsertAttachment(
                    ByVal scConnection As SqlClient.SqlConnection,
                    ByVal strType As String,
                    ByVal strTransactionID As String,
                    ByVal strFileName As String,
                    ByVal strFileType As String,
                    ByVal intFileIndex As Integer) As Attachments
        Dim strSQL As String
        Dim aAttachment As Attachments = Nothing
        ' OUTPUT produces a result set, which is why the command runs through ExecuteReader
        ' instead of ExecuteNonQuery; the values read back are the stored ones, including the key
        ' filled in by the table.
        strSQL = "INSERT INTO [Attachments] (TransactionType, TransactionID, FileName, FileType, FileIndex, CreatedDate) 
                    OUTPUT Inserted.AttachmentID, Inserted.TransactionType, Inserted.TransactionID, Inserted.FileName, Inserted.FileType, Inserted.FileIndex, Inserted.CreatedDate 
                    VALUES(@TransactionType, @TransactionID, @FileName, @FileType, @FileIndex, @CreatedDate)"
        Using scCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQL, scConnection)
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@TransactionType", strType))
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@TransactionID", strTransactionID))
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@FileName", strFileName))
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@FileType", strFileType))
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@FileIndex", intFileIndex))
            ' CreatedDate is stamped from this machine's local clock at the time of the call, not
            ' from the database server's clock.
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@CreatedDate", Date.Now))
            ' The OUTPUT clause yields one row per inserted row, so this single-row insert gives
            ' one object. If no row came back, the method would return Nothing.
            Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()
                If drReader.HasRows Then
                    While drReader.Read()
                        aAttachment = New Attachments With {
                        .AttachmentID = If(drReader.IsDBNull(drReader.GetOrdinal("AttachmentID")), Guid.Empty, drReader.GetGuid(drReader.GetOrdinal("AttachmentID"))),
                        .TransactionType = If(drReader.IsDBNull(drReader.GetOrdinal("TransactionType")), "", drReader.GetString(drReader.GetOrdinal("TransactionType"))),
                        .TransactionID = If(drReader.IsDBNull(drReader.GetOrdinal("TransactionID")), "", drReader.GetString(drReader.GetOrdinal("TransactionID"))),
                        .FileName = If(drReader.IsDBNull(drReader.GetOrdinal("FileName")), "", drReader.GetString(drReader.GetOrdinal("FileName"))),
                        .FileType = If(drReader.IsDBNull(drReader.GetOrdinal("FileType")), "", drReader.GetString(drReader.GetOrdinal("FileType"))),
                        .FileIndex = If(drReader.IsDBNull(drReader.GetOrdinal("FileIndex")), -1, drReader.GetInt32(drReader.GetOrdinal("FileIndex"))),
                        .CreatedDate = If(drReader.IsDBNull(drReader.GetOrdinal("CreatedDate")), Date.Now, drReader.GetDateTime(drReader.GetOrdinal("CreatedDate")))}
                    End While
                End If
            End Using
        End Using
        ' The returned object is the one built from the OUTPUT row, so its AttachmentID is the key
        ' the database actually stored.
        Return aAttachment
    End Function

    ''' <summary>
    ''' Inserts a row whose fields, including AttachmentID and CreatedDate, all come from the passed
    ''' object. The OUTPUT row becomes the return value; if the reader yields no row, the caller's
    ''' own object is returned unchanged.
    ''' </summary>
    Friend Shared Function InsertAttachment(ByVal scConnection As SqlClient.SqlConnection, ByVal aAttachment As Attachments) As Attachments
        Dim strSQL As String
        strSQL = "INSERT INTO [Attachments] (AttachmentID, TransactionType, TransactionID, FileName, FileType, FileIndex, CreatedDate) 
                    OUTPUT Inserted.AttachmentID, Inserted.TransactionType, Inserted.TransactionID, Inserted.FileName, Inserted.FileType, Inserted.FileIndex, Inserted.CreatedDate 
                    VALUES(@AttachmentID, @TransactionType, @TransactionID, @FileName, @FileType, @FileIndex, @CreatedDate)"
        Using scCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQL, scConnection)
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@AttachmentID", aAttachment.AttachmentID))
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@TransactionType", aAttachment.TransactionType))
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@TransactionID", aAttachment.TransactionID))
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@FileName", aAttachment.FileName))
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@FileType", aAttachment.FileType))
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@FileIndex", aAttachment.FileIndex))
            ' CreatedDate keeps the caller's value here, while the parameter-list overloads stamp
            ' Date.Now.
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@CreatedDate", aAttachment.CreatedDate))
            Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()
                If drReader.HasRows Then
                    While drReader.Read()
                        ' Reassigning the ByVal parameter only changes the local reference; the
                        ' caller's variable still points to its original object, so the stored
                        ' values are seen only through the return value.
                        aAttachment = New Attachments With {
                        .AttachmentID = If(drReader.IsDBNull(drReader.GetOrdinal("AttachmentID")), Guid.Empty, drReader.GetGuid(drReader.GetOrdinal("AttachmentID"))),
                        .TransactionType = If(drReader.IsDBNull(drReader.GetOrdinal("TransactionType")), "", drReader.GetString(drReader.GetOrdinal("TransactionType"))),
                        .TransactionID = If(drReader.IsDBNull(drReader.GetOrdinal("TransactionID")), "", drReader.GetString(drReader.GetOrdinal("TransactionID"))),
                        .FileName = If(drReader.IsDBNull(drReader.GetOrdinal("FileName")), "", drReader.GetString(drReader.GetOrdinal("FileName"))),
                        .FileType = If(drReader.IsDBNull(drReader.GetOrdinal("FileType")), "", drReader.GetString(drReader.GetOrdinal("FileType"))),
                        .FileIndex = If(drReader.IsDBNull(drReader.GetOrdinal("FileIndex")), -1, drReader.GetInt32(drReader.GetOrdinal("FileIndex"))),
                        .CreatedDate = If(drReader.IsDBNull(drReader.GetOrdinal("CreatedDate")), Date.Now, drReader.GetDateTime(drReader.GetOrdinal("CreatedDate")))}
                    End While
                End If
            End Using
        End Using
        Return aAttachment
    End Function

    ''' <summary>
    ''' Opens a connection just for one insert and returns the object built from the OUTPUT row, or
    ''' Nothing if no row came back.
    ''' </summary>
    Friend Shared Function InsertAttachment(
                    ByVal strSqlConnection As String,
                    ByVal strType As String,
                    ByVal strTransactionID As String,
                    ByVal strFileName As String,
                    ByVal strFileType As String,
                    ByVal intFileIndex As Integer) As Attachments
        Dim aAttachment As Attachments = Nothing

        Using scConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSqlConnection)
            scConnection.Open()
            Try
                aAttachment = InsertAttachment(scConnection, strType, strTransactionID, strFileName, strFileType, intFileIndex)
            Finally
                scConnection.Close()
            End Try
        End Using

        Return aAttachment
    End Function
    ''' <summary>
    ''' Deletes only the database row and leaves any file on disk alone. The result is True when at
    ''' least one row was removed, so False means no row had that ID.
    ''' </summary>
    Friend Shared Function DeleteAttachment(ByVal scConnection As SqlClient.SqlConnection, ByVal gID As System.Guid) As Boolean
        Dim blnRet As Boolean = False
        Dim strSQL As String

        strSQL = "DELETE FROM [Attachments] WHERE [AttachmentID] = @AttachmentID;"
        Using scCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQL, scConnection)
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@AttachmentID", gID))
            ' ExecuteNonQuery returns the number of affected rows, so one matching row gives 1 > 0
            ' = True and none gives False.
            blnRet = scCommand.ExecuteNonQuery() > 0
        End Using
        Return blnRet
    End Function

    ''' <summary>
    ''' Deletes both the stored file and its row. The row is read first because the file name exists
    ''' only in the table; the file path is strFilePath joined with that stored FileName.
    ''' </summary>
    Friend Shared Function DeleteAttachment(ByVal strSqlConnection As String, ByVal gID As System.Guid, ByVal strFilePath As String) As Boolean
        Dim blnRet As Boolean = False
        Dim aAttachment As Attachments

        Using scConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSqlConnection)
            scConnection.Open()
            Try
                ' The lookup and the delete share one connection, so the whole operation opens
                ' only a single connection.
                aAttachment = GetAttachment(scConnection, gID)
                If aAttachment IsNot Nothing Then
                    ' Path.Combine("uploads", "scan.pdf") gives "uploads\scan.pdf" on Windows. The
                    ' file goes first, so if File.Delete throws, for example because the file is
                    ' in use, the row delete never runs and the row still names the file.
                    ' File.Delete does not throw when the file is simply absent and its folder
                    ' exists, so the row can still be removed in that case.
                    System.IO.File.Delete(System.IO.Path.Combine(strFilePath, aAttachment.FileName))
                    blnRet = DeleteAttachment(scConnection, gID)
                Else
                    ' Returning inside Try still runs the Finally block, so the connection is
                    ' closed. The result is False because no row had that ID.
                    Return blnRet
                End If
            Finally
                scConnection.Close()
            End Try
        End Using
        Return blnRet
    End Function

    ''' <summary>
    ''' Async form of the key-less insert, with the same SQL, parameters and OUTPUT mapping. Only
    ''' command execution is awaited; the Read calls that follow run synchronously.
    ''' </summary>
    Friend Shared Async Function InsertAttachmentAsync(ByVal scConnection As SqlClient.SqlConnection,
                    ByVal strType As String,
                    ByVal strTransactionID As String,
                    ByVal strFileName As String,
                    ByVal strFileType As String,
                    ByVal intFileIndex As Integer) As Task(Of Attachments)
        Dim strSQL As String
        Dim aAttachment As Attachments = Nothing
        strSQL = "INSERT INTO [Attachments] (TransactionType, TransactionID, FileName, FileType, FileIndex, CreatedDate) 
                    OUTPUT Inserted.AttachmentID, Inserted.TransactionType, Inserted.TransactionID, Inserted.FileName, Inserted.FileType, Inserted.FileIndex, Inserted.CreatedDate 
                    VALUES(@TransactionType, @TransactionID, @FileName, @FileType, @FileIndex, @CreatedDate)"
        Using scCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQL, scConnection)
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@TransactionType", strType))
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@TransactionID", strTransactionID))
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@FileName", strFileName))
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@FileType", strFileType))
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@FileIndex", intFileIndex))
            ' As in the synchronous insert, the timestamp comes from the local clock at the moment
            ' the parameters are built.
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@CreatedDate", Date.Now))
            Using drReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync()
                If drReader.HasRows Then
                    While drReader.Read()
                        aAttachment = New Attachments With {
                        .AttachmentID = If(drReader.IsDBNull(drReader.GetOrdinal("AttachmentID")), Guid.Empty, drReader.GetGuid(drReader.GetOrdinal("AttachmentID"))),
                        .TransactionType = If(drReader.IsDBNull(drReader.GetOrdinal("TransactionType")), "", drReader.GetString(drReader.GetOrdinal("TransactionType"))),
                        .TransactionID = If(drReader.IsDBNull(drReader.GetOrdinal("TransactionID")), "", drReader.GetString(drReader.GetOrdinal("TransactionID"))),
                        .FileName = If(drReader.IsDBNull(drReader.GetOrdinal("FileName")), "", drReader.GetString(drReader.GetOrdinal("FileName"))),
                        .FileType = If(drReader.IsDBNull(drReader.GetOrdinal("FileType")), "", drReader.GetString(drReader.GetOrdinal("FileType"))),
                        .FileIndex = If(drReader.IsDBNull(drReader.GetOrdinal("FileIndex")), -1, drReader.GetInt32(drReader.GetOrdinal("FileIndex"))),
                        .CreatedDate = If(drReader.IsDBNull(drReader.GetOrdinal("CreatedDate")), Date.Now, drReader.GetDateTime(drReader.GetOrdinal("CreatedDate")))}
                    End While
                End If
            End Using
        End Using
        ' Returns Nothing only if the OUTPUT clause produced no row.
        Return aAttachment
    End Function

    ''' <summary>
    ''' Async form of the connection-string insert.
    ''' </summary>
    Friend Shared Async Function InsertAttachmentAsync(
                    ByVal strSqlConnection As String,
                    ByVal strType As String,
                    ByVal strTransactionID As String,
                    ByVal strFileName As String,
                    ByVal strFileType As String,
                    ByVal intFileIndex As Integer) As Task(Of Attachments)
        Dim aAttachment As Attachments = Nothing

        Using scConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSqlConnection)
            ' Open runs synchronously, so the calling thread waits while the connection is
            ' established; only the insert itself is awaited.
            scConnection.Open()
            Try
                aAttachment = Await InsertAttachmentAsync(scConnection, strType, strTransactionID, strFileName, strFileType, intFileIndex)
            Finally
                ' The Finally block runs after the awaited insert completes or faults, so the
                ' connection stays open for the whole asynchronous operation.
                scConnection.Close()
            End Try
        End Using

        Return aAttachment
    End Function

    ''' <summary>
    ''' Async form of the row-only delete; the file on disk is left alone.
    ''' </summary>
    Friend Shared Async Function DeleteAttachmentAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal gID As System.Guid) As Task(Of Boolean)
        Dim blnRet As Boolean = False
        Dim strSQL As String

        strSQL = "DELETE FROM [Attachments] WHERE [AttachmentID] = @AttachmentID;"
        Using scCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQL, scConnection)
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@AttachmentID", gID))
            ' In Visual Basic, Await binds tighter than the comparison, so the awaited row count
            ' is compared with zero, giving True for one or more deleted rows.
            blnRet = Await scCommand.ExecuteNonQueryAsync() > 0
        End Using
        Return blnRet
    End Function

    ''' <summary>
    ''' Async form of the file-and-row delete, keeping the same order: look the row up, delete the
    ''' file, then delete the row, all on one connection.
    ''' </summary>
    Friend Shared Async Function DeleteAttachmentAsync(ByVal strSqlConnection As String, ByVal gID As System.Guid, ByVal strFilePath As String) As Task(Of Boolean)
        Dim blnRet As Boolean = False
        Dim aAttachment As Attachments

        Using scConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSqlConnection)
            scConnection.Open()
            Try
                ' The async lookup runs on the same connection as the later delete, and each query
                ' is awaited in turn, so the two commands never overlap on it.
                aAttachment = Await GetAttachmentAsync(scConnection, gID)
                If aAttachment IsNot Nothing Then
                    ' File.Delete runs synchronously between the two awaits. A failure here skips
                    ' the row delete, just as in the synchronous version.
                    System.IO.File.Delete(System.IO.Path.Combine(strFilePath, aAttachment.FileName))
                    blnRet = Await DeleteAttachmentAsync(scConnection, gID)
                Else
                    ' Returns False when no row matched; the Finally block still closes the
                    ' connection.
                    Return blnRet
                End If
            Finally
                scConnection.Close()
            End Try
        End Using
        Return blnRet
    End Function

    ''' <summary>
    ''' Async form of the lookup by key on an open connection. Same mapping and defaults as
    ''' GetAttachment, and it returns Nothing when no row matches.
    ''' </summary>
    Friend Shared Async Function GetAttachmentAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal gID As System.Guid) As Task(Of Attachments)
        Dim strSQL As String
        Dim aAttachment As Attachments = Nothing

        strSQL = "SELECT * FROM [Attachments] WHERE [AttachmentID] = @AttachmentID"
        Using scCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQL, scConnection)
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@AttachmentID", gID))
            ' Only ExecuteReaderAsync is awaited; the rows themselves are read with the
            ' synchronous Read.
            Using drReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync()
                If drReader.HasRows Then
                    While drReader.Read()
                        aAttachment = New Attachments With {
                        .AttachmentID = If(drReader.IsDBNull(drReader.GetOrdinal("AttachmentID")), Guid.Empty, drReader.GetGuid(drReader.GetOrdinal("AttachmentID"))),
                        .TransactionType = If(drReader.IsDBNull(drReader.GetOrdinal("TransactionType")), "", drReader.GetString(drReader.GetOrdinal("TransactionType"))),
                        .TransactionID = If(drReader.IsDBNull(drReader.GetOrdinal("TransactionID")), "", drReader.GetString(drReader.GetOrdinal("TransactionID"))),
                        .FileName = If(drReader.IsDBNull(drReader.GetOrdinal("FileName")), "", drReader.GetString(drReader.GetOrdinal("FileName"))),
                        .FileType = If(drReader.IsDBNull(drReader.GetOrdinal("FileType")), "", drReader.GetString(drReader.GetOrdinal("FileType"))),
                        .FileIndex = If(drReader.IsDBNull(drReader.GetOrdinal("FileIndex")), -1, drReader.GetInt32(drReader.GetOrdinal("FileIndex"))),
                        .CreatedDate = If(drReader.IsDBNull(drReader.GetOrdinal("CreatedDate")), Date.Now, drReader.GetDateTime(drReader.GetOrdinal("CreatedDate")))}
                    End While
                End If
            End Using
        End Using
        Return aAttachment
    End Function

    ''' <summary>
    ''' Opens a connection just for one async lookup and returns what the connection overload
    ''' returns.
    ''' </summary>
    Friend Shared Async Function GetAttachmentAsync(ByVal strSqlConnection As String, ByVal gID As System.Guid) As Task(Of Attachments)
        Dim aAttachment As Attachments = Nothing

        Using scConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSqlConnection)
            scConnection.Open()
            Try
                aAttachment = Await GetAttachmentAsync(scConnection, gID)
            Finally
                scConnection.Close()
            End Try
        End Using

        Return aAttachment

    End Function

    ''' <summary>
    ''' Async form of the lookup by order number, with the same string-valued order parameter and
    ''' the same mapping; the result is an empty list rather than Nothing when nothing matches.
    ''' </summary>
    Friend Shared Async Function GetAttachmentsAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal lngOrderID As Long) As Task(Of List(Of Attachments))
        Dim aList As New List(Of Attachments)
        Dim strSQL As String
        Dim aAttachment As Attachments

        strSQL = "SELECT * FROM [Attachments] WHERE [TransactionID] = @OrderID"
        Using scCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQL, scConnection)
            ' The order number goes in as text, as in the synchronous version, so matching is by
            ' exact string equality.
            scCommand.Parameters.Add(New SqlClient.SqlParameter("@OrderID", lngOrderID.ToString()))
            Using drReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync()
                If drReader.HasRows Then
                    While drReader.Read()
                        aAttachment = New Attachments With {
                        .AttachmentID = If(drReader.IsDBNull(drReader.GetOrdinal("AttachmentID")), Guid.Empty, drReader.GetGuid(drReader.GetOrdinal("AttachmentID"))),
                        .TransactionType = If(drReader.IsDBNull(drReader.GetOrdinal("TransactionType")), "", drReader.GetString(drReader.GetOrdinal("TransactionType"))),
                        .TransactionID = If(drReader.IsDBNull(drReader.GetOrdinal("TransactionID")), "", drReader.GetString(drReader.GetOrdinal("TransactionID"))),
                        .FileName = If(drReader.IsDBNull(drReader.GetOrdinal("FileName")), "", drReader.GetString(drReader.GetOrdinal("FileName"))),
                        .FileType = If(drReader.IsDBNull(drReader.GetOrdinal("FileType")), "", drReader.GetString(drReader.GetOrdinal("FileType"))),
                        .FileIndex = If(drReader.IsDBNull(drReader.GetOrdinal("FileIndex")), -1, drReader.GetInt32(drReader.GetOrdinal("FileIndex"))),
                        .CreatedDate = If(drReader.IsDBNull(drReader.GetOrdinal("CreatedDate")), Date.Now, drReader.GetDateTime(drReader.GetOrdinal("CreatedDate")))}
                        ' Each row becomes its own object in the list, in the order the server
                        ' returned the rows.
                        aList.Add(aAttachment)
                    End While
                End If
            End Using
        End Using
        Return aList
    End Function

    ''' <summary>
    ''' Opens a connection just for this query; the empty list created first is replaced by the
    ''' inner call's result.
    ''' </summary>
    Friend Shared Async Function GetAttachmentsAsync(ByVal strSqlConnection As String, ByVal lngOrderID As Long) As Task(Of List(Of Attachments))
        Dim aList As New List(Of Attachments)

        Using scConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(strSqlConnection)
            scConnection.Open()
            Try
                aList = Await GetAttachmentsAsync(scConnection, lngOrderID)
            Finally
                scConnection.Close()
            End Try
        End Using

        ' If the inner call throws, this line is never reached, and the exception surfaces through
        ' the returned task after the connection is closed.
        Return aList
    End Function

End Class
