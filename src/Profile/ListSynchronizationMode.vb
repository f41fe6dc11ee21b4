Namespace Profile

    ''' <summary>
    ''' When a list of a profile takes its items from its data source.
    ''' </summary>
    Public Enum ListSynchronizationMode
        None
        Automatic
        Manual
    End Enum

End Namespace
