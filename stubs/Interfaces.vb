' Stand-in for the maker's interface library: only the types and members the host and the add-in call.

Namespace SolbeLia.Interfaces.Application

    Public Interface IApplication
        Event Closing As EventHandler
    End Interface

    Public Enum ApplicationHostType
        Console
    End Enum

    ''' <summary>
    ''' Describes a mode of the application that a host is asked to allow before it is activated.
    ''' </summary>
    Public Interface IApplicationModeDescriptor
    End Interface

    Public Interface IApplicationHost
        Inherits IApplication
        Sub InitializeServices()
        Sub TerminateServices()
        ReadOnly Property HostType As ApplicationHostType
        Sub Close()
        ReadOnly Property HWnd As Integer
        Function GetService(Of T As Class)() As T
        Function CanActivateMode(descriptor As IApplicationModeDescriptor) As Boolean
    End Interface

    ''' <summary>
    ''' A message of the application at a trace level.
    ''' </summary>
    Public Interface IFeed
        ReadOnly Property Level As TraceLevel
        ReadOnly Property Message As String
        Function ToXml() As XElement
    End Interface

    Public Interface IApplicationSequencerDescriptor
        ReadOnly Property Key As String
    End Interface

    Public Interface IApplicationSequencer
        Inherits IObservable(Of IFeed), IDisposable
        Function GetRequiredParameters() As SolbeLia.Library.ApplicationSequencerParameterInfo()
        Sub Initialize(parameters As Dictionary(Of String, Object))
        Sub Start()
        Sub Cancel()
    End Interface

End Namespace

Namespace SolbeLia.Interfaces.Security

    Public Class SecurityException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
