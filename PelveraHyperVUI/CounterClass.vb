''' <summary>
''' Holds four auto-implemented string properties without validation, each starting as Nothing.
''' </summary>
Public Class CounterClass
    Public Property HostName() As String
    Public Property CounterName() As String
    Public Property CounterVariable() As String
    Public Property Attributes() As String

End Class
