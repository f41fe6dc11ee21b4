Namespace Profile

    ''' <summary>
    ''' The outcome of a table export: Exception says why it failed.
    ''' </summary>
    Public Class ExportResult
        Public Property Result As Boolean
        Public Property Exception As Exception
    End Class

End Namespace
