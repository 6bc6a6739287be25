Imports System.Xml.Serialization
Imports System.IO

Public Class SettingsStore
    ''' <summary>
    ''' Subfolder under the machine-wide application data folder that holds both the settings file
    ''' and its backup.
    ''' </summary>
    Private Const APPDATA_FOLDER_NAME As String = "Valtatia Pty Ltd\IXRORIO Mobile Web Service"
    Public Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(value As String)
            _ConnectionString = value
        End Set
    End Property
    Private _ConnectionString As String
    ''' <summary>
    ''' XmlSerializer calls this constructor before filling properties, so the placeholder survives
    ''' only when the file lacks a ConnectionString element.
    ''' </summary>
    Public Sub New()
        ' Default Values
        Me.ConnectionString = "Data Source=[Server];Initial Catalog=[Database];User ID=[User];Password=[Password]"
    End Sub
    ''' <summary>
    ''' Writes the main file and then copies it over the backup, so after a successful save both
    ''' files hold identical content.
    ''' </summary>
    Public Sub SaveSettings()
        Dim settingsFileInfo As New FileInfo(SettingsFile)
        ' FileStream cannot create missing folders, so the directory must exist first.
        If Not settingsFileInfo.Directory.Exists Then
            settingsFileInfo.Directory.Create()
        End If

        ' FileMode.Create truncates any existing file, so each save rewrites it completely.
        Using fs As New FileStream(settingsFileInfo.FullName, FileMode.Create)
            ' Only the public read/write ConnectionString is serialized; the shared path
            ' properties are not instance data.
            Dim xml As New XmlSerializer(GetType(SettingsStore))
            xml.Serialize(fs, Me)
            fs.Flush()
            fs.Close()
        End Using

        ' Backup, just in case
        File.Copy(SettingsFile, SettingsFileBackup, True)
    End Sub
    Public Shared Function LoadSettings() As SettingsStore
        ' Any failure on the main file, whether missing or unreadable, falls back to the backup;
        ' if that also fails, its exception reaches the caller.
        Try
            Return LoadSettings(SettingsFile)
        Catch ex As Exception
            Return LoadSettings(SettingsFileBackup)
        End Try
    End Function
    Private Shared Function LoadSettings(strPath As String) As SettingsStore
        Dim settingsResult As SettingsStore
        Dim settingsFileInfo As New FileInfo(strPath)
        If Not settingsFileInfo.Directory.Exists Then
            settingsFileInfo.Directory.Create()
        End If

        If settingsFileInfo.Exists Then
            Using fs As New FileStream(settingsFileInfo.FullName, FileMode.Open)
                Dim xml As New XmlSerializer(GetType(SettingsStore))
                settingsResult = DirectCast(xml.Deserialize(fs), SettingsStore)
                fs.Close()
            End Using
        Else
            ' Throwing here, rather than returning defaults, is what lets the public overload try
            ' the backup.
            Throw New System.IO.FileNotFoundException("Settings file not found.", strPath)
        End If
        Return settingsResult
    End Function
    Public Shared ReadOnly Property SettingsFile() As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), APPDATA_FOLDER_NAME, "settings.xml")
        End Get
    End Property

    Public Shared ReadOnly Property SettingsFileBackup() As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), APPDATA_FOLDER_NAME, "settings_backup.xml")
        End Get
    End Property
End Class
