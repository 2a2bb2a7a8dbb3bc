Imports Hyper_V_Suite_Common

''' <summary>
''' The instance and category of one counter sample, for finding that counter in a list of
''' CounterInstance.
''' </summary>
Public Class CounterMatchContext
    Public Property TargetInstance As String
    Public Property CategoryName As String

    Public Function IsSameCounter(ByVal objInstance As CounterInstance) As Boolean
        Return objInstance.InstanceName = TargetInstance AndAlso objInstance.CounterCategory = CategoryName
    End Function
End Class
