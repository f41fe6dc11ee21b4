' Stand-in for the maker's application library: only the types and members the host calls.
Imports SolbeLia.Interfaces.Application

Namespace SolbeLia.Library

    ''' <summary>
    ''' A console host has no window messages to pump: shutting it down has nothing to stop.
    ''' </summary>
    Public Class MessagePump
        Public Sub ShutDown()
        End Sub
    End Class

    Public Class ApplicationBase
        ''' <summary>
        ''' Lets other work on this thread go on; a console has no window messages to process.
        ''' </summary>
        Public Shared Sub DoEvents()
            Threading.Thread.Yield()
        End Sub
    End Class

    ''' <summary>
    ''' Holds the modes of an application. The application registers none with the console host.
    ''' </summary>
    Public Class ModeFactory
        Public Sub New(application As Object)
        End Sub

        Public Sub Initialize(hostName As String)
        End Sub
    End Class

    Public Class CallingAssemblyModeFactory
        Inherits ModeFactory

        Public Sub New(application As Object)
            MyBase.New(application)
        End Sub
    End Class

    ''' <summary>
    ''' Holds the sequencers of an application by key. The application registers none with the console host.
    ''' </summary>
    Public Class ApplicationSequencerFactory
        Private ReadOnly _sequencers As New Dictionary(Of IApplicationSequencerDescriptor, Func(Of IApplicationSequencer))

        Public Sub New(application As Object)
        End Sub

        Public Sub Initialize()
            _sequencers.Clear()
        End Sub

        Public Function GetAvailableSequencers() As IApplicationSequencerDescriptor()
            Return _sequencers.Keys.ToArray()
        End Function

        Public Function CreateSequencer(key As String) As IApplicationSequencer
            Dim descriptor = _sequencers.Keys.FirstOrDefault(Function(d) d.Key = key)
            If descriptor Is Nothing Then Throw New UserFriendlyException(String.Format("Application sequencer with key {0} not found.", key))
            Return _sequencers(descriptor)()
        End Function
    End Class

    Public Class ApplicationSequencerParameterInfo
        Public Property Name As String
        Public Property ParameterType As Type
        Public Property Mandatory As Boolean
        Public Property Description As String
        Public Property Example As String
    End Class

    ''' <summary>
    ''' An error whose message is meant for the user as it is.
    ''' </summary>
    Public Class UserFriendlyException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    Public Class MandatoryParameterMissingException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class InvalidParameterTypeException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
