Namespace ViewModel

    ''' <summary>
    ''' A presenter of the add-in's views. The console host shows none.
    ''' </summary>
    Public Interface IPresenter
    End Interface

End Namespace
