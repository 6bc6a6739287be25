' Stand-in for an SMTP server: on 127.0.0.1, no TLS, takes AUTH PLAIN, LOGIN and XOAUTH2 (any
' credentials) or no AUTH, and keeps each message as <mail>/<time>-<n>.eml, whose first line,
' "X-Stand-In-Login:", tells the login it was given.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Serve answers one client's SMTP session line by line and remembers the login from its latest
''' AUTH. It hands each DATA body to Keep, which OAuthServer also calls for messages sent through
''' the Gmail API.
''' </summary>
Public Class SmtpServer
    Private ReadOnly m_strMailDir As String
    Private m_intCount As Integer

    Public Sub New(strMailDir As String)
        m_strMailDir = strMailDir
        Directory.CreateDirectory(strMailDir)
    End Sub

    ' Writes a message where a test can read it back
    Public Sub Keep(strLogin As String, strMessage As String)
        Dim n = Threading.Interlocked.Increment(m_intCount)
        File.WriteAllText(Path.Combine(m_strMailDir, DateTime.UtcNow.Ticks & "-" & n & ".eml"), "X-Stand-In-Login: " & strLogin & vbCrLf & strMessage)
    End Sub

    Public Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.Latin1)
            Dim writer As New StreamWriter(stream, Encoding.Latin1) With {.NewLine = vbCrLf, .AutoFlush = True}
            Dim strLogin = "none"
            Try
                writer.WriteLine("220 localhost SMTP stand-in")
                Do
                    Dim strLine = reader.ReadLine()
                    If strLine Is Nothing Then Exit Do
                    Select Case strLine.Split(" "c)(0).ToUpperInvariant()
                        Case "EHLO"
                            writer.WriteLine("250-localhost")
                            writer.WriteLine("250-AUTH PLAIN LOGIN XOAUTH2")
                            writer.WriteLine("250 8BITMIME")
                        Case "AUTH"
                            strLogin = Authenticate(strLine.Split(" "c), reader, writer)
                            ' Any credentials succeed here, whereas a real server answers 535 to
                            ' wrong ones.
                            writer.WriteLine("235 2.7.0 Authentication successful")
                        Case "DATA"
                            writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                            Dim message As New StringBuilder()
                            Do
                                strLine = reader.ReadLine()
                                If strLine Is Nothing OrElse strLine = "." Then Exit Do
                                message.Append(If(strLine.StartsWith("."), strLine.Substring(1), strLine)).Append(vbCrLf)
                            Loop
                            Keep(strLogin, message.ToString())
                            writer.WriteLine("250 2.0.0 OK")
                        Case "QUIT"
                            writer.WriteLine("221 2.0.0 Bye")
                            Exit Do
                        ' MAIL and RCPT are accepted without checking addresses or order, and DATA
                        ' is kept even without them, unlike a real server.
                        Case "HELO", "MAIL", "RCPT", "RSET", "NOOP"
                            writer.WriteLine("250 OK")
                        Case Else
                            writer.WriteLine("502 5.5.2 Command not recognized")
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' AUTH mechanism [initial-response]; returns "MECHANISM user secret"
    Private Shared Function Authenticate(words As String(), reader As StreamReader, writer As StreamWriter) As String
        Dim strMechanism = words(1).ToUpperInvariant()
        Dim Answer = Function(strPrompt As String) As String
                         writer.WriteLine("334 " & strPrompt)
                         Return Encoding.UTF8.GetString(Convert.FromBase64String(reader.ReadLine()))
                     End Function
        Dim strFirst = If(words.Length > 2, Encoding.UTF8.GetString(Convert.FromBase64String(words(2))), Nothing)
        Select Case strMechanism
            Case "LOGIN"
                Dim strUser = If(strFirst, Answer("VXNlcm5hbWU6"))
                Return "LOGIN " & strUser & " " & Answer("UGFzc3dvcmQ6")
            Case "XOAUTH2"
                ' user=<user>^Aauth=Bearer <token>^A^A
                Dim parts = If(strFirst, Answer("")).Split(ChrW(1))
                Return "XOAUTH2 " & parts(0).Substring(5) & " " & parts(1).Substring(12)
            Case Else
                ' PLAIN: authzid^@user^@password
                Dim parts = If(strFirst, Answer("")).Split(ChrW(0))
                Return strMechanism & " " & parts(1) & " " & parts(2)
        End Select
    End Function
End Class
