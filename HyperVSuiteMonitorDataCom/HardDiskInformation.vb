' Holds a disk's name and its current and maximum file sizes, with no logic.
Imports Microsoft.VisualBasic
Imports System
Imports System.Management


Public Class HardDiskInformation
    Public Property strHardDiskName() As String
    Public Property CurrentFileSize() As Double
    Public Property MaximumFileSize() As Double
End Class
