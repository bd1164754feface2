''' <summary>
''' Carries an error message string alongside a DirectoryServices DirectorySearcher.
''' </summary>
Public Class adGroupResult
    Public [Error] As String
    Public ds As System.DirectoryServices.DirectorySearcher
End Class
