''' <summary>
''' Carries an untyped result together with an exception in two public fields.
''' </summary>
Public Class ApiResult
    Public Result As Object
    Public ErrorException As Exception
End Class
