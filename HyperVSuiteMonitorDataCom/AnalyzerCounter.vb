''' <summary>
''' A plain data holder for one counter sample: the host and virtual machine it belongs to, its
''' instance, counter name and category, its numeric value and the time it was generated.
''' </summary>
Public Class AnalyzerCounter
    ''' <summary>
    ''' Gets or sets HostName
    ''' </summary>
    ''' <returns>System.String.</returns>
    Public Property HostName As String
    ''' <summary>
    ''' Gets or sets VMName
    ''' </summary>
    ''' <returns>System.String.</returns>
    Public Property VMName As String
    ''' <summary>
    ''' Gets or sets InstanceName
    ''' </summary>
    ''' <returns>System.String.</returns>
    Public Property InstanceName As String
    ''' <summary>
    ''' Gets or sets CounterName
    ''' </summary>
    ''' <returns>System.String.</returns>
    Public Property CounterName As String
    ''' <summary>
    ''' Gets or sets CounterValue
    ''' </summary>
    ''' <returns>System.Double.</returns>
    Public Property CounterValue As Double
    ''' <summary>
    ''' Gets or sets CounterCategory
    ''' </summary>
    ''' <returns>System.String.</returns>
    Public Property CounterCategory As String
    ''' <summary>
    ''' Gets or sets GeneratedDateTime
    ''' </summary>
    ''' <returns>System.DateTime.</returns>
    Public Property GeneratedDateTime As Date
End Class
