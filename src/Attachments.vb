''' <summary>
''' Holds one attachment record as a plain data object with no behaviour of its own. Each of the
''' eight public properties simply reads or writes its private backing field, with no validation,
''' conversion or change notification. Unset members keep their type defaults: an empty Guid,
''' Nothing for the strings and the byte array, zero for FileIndex and DateTime's minimum value for
''' CreatedDate. FileData stores and returns the same array reference it was given, so a change made
''' to that array through either reference is seen by both.
''' </summary>
Public Class Attachments
    Public Property AttachmentID() As Guid
        Get
            Return _AttachmentID
        End Get
        Set(value As Guid)
            _AttachmentID = value
        End Set
    End Property
    Private _AttachmentID As Guid
    Public Property TransactionType() As String
        Get
            Return _TransactionType
        End Get
        Set(value As String)
            _TransactionType = value
        End Set
    End Property
    Private _TransactionType As String
    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(value As String)
            _TransactionID = value
        End Set
    End Property
    Private _TransactionID As String
    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(value As String)
            _FileName = value
        End Set
    End Property
    Private _FileName As String
    Public Property FileType() As String
        Get
            Return _FileType
        End Get
        Set(value As String)
            _FileType = value
        End Set
    End Property
    Private _FileType As String
    Public Property FileIndex() As Integer
        Get
            Return _FileIndex
        End Get
        Set(value As Integer)
            _FileIndex = value
        End Set
    End Property
    Private _FileIndex As Integer
    Public Property CreatedDate() As DateTime
        Get
            Return _CreatedDate
        End Get
        Set(value As DateTime)
            _CreatedDate = value
        End Set
    End Property
    Private _CreatedDate As DateTime
    Public Property FileData() As Byte()
        Get
            Return _FileData
        End Get
        Set(value As Byte())
            _FileData = value
        End Set
    End Property
    Private _FileData() As Byte
End Class
