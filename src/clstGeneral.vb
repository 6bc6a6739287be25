Imports System.Data.SqlClient

Public Class clstGeneral
    ''' <summary>
    ''' Expects an already open connection whose lifetime the caller owns. Returns an empty string
    ''' when no row matches or the value is NULL.
    ''' </summary>
    Friend Shared Function ConfigValue(cnn As SqlConnection, strKey As String) As String
        Dim strResult As String = ""
        Dim strSQL As String = "" & _
            "SELECT fldConfigValue " & _
            "FROM CONFIG " & _
            "WHERE fldConfigKey = @Key;"

        Using dbConfig As New SqlCommand(strSQL, cnn)
            dbConfig.Parameters.Add(New SqlParameter("Key", strKey))

            Dim drConfig As SqlDataReader = dbConfig.ExecuteReader()
            ' If several rows share the key, the loop keeps the value from the last row read.
            While drConfig.Read
                strResult = If(drConfig.IsDBNull(0), "", drConfig.GetString(0))
            End While
            drConfig.Close()
        End Using

        Return strResult
    End Function

    ''' <summary>
    ''' Opens its own connection for a single lookup and closes it even when the query throws.
    ''' </summary>
    Friend Shared Function ConfigValue(strSqlConnection As String, strKey As String) As String
        Dim strResult As String = ""
        Using cnn As New SqlConnection(strSqlConnection)
            cnn.Open()
            Try
                strResult = clstGeneral.ConfigValue(cnn, strKey)
            Finally
                cnn.Close()
            End Try
        End Using
        Return strResult
    End Function


    ''' <summary>
    ''' Proves the connection string works with a trivial round trip: success returns "1", while
    ''' connection or query failures surface as exceptions rather than a value.
    ''' </summary>
    Friend Shared Function Test(strSqlConnection As String) As String
        Dim intResult As Integer = 0
        Dim strSQL As String = "SELECT 1;"
        Using cnn As New SqlConnection(strSqlConnection)
            cnn.Open()
            Try
                Using db As New SqlCommand(strSQL, cnn)
                    intResult = db.ExecuteScalar()
                End Using
            Finally
                cnn.Close()
            End Try
        End Using

        Return CStr(intResult)

    End Function
End Class
