Imports Cad
Imports Pdm

''' <summary>
''' How the host's services are set up for a run.
''' </summary>
Public Class ServiceOptions

    ''' <summary>
    ''' Attach to the running CAD session when one is available, else start one.
    ''' </summary>
    Public Property UseCadSession As Boolean

    ''' <summary>
    ''' Documents may be opened from paths on disk.
    ''' </summary>
    Public Property UseFileSystem As Boolean

End Class

''' <summary>
''' The services the host hands to the application: the CAD session, the vault client and the options.
''' </summary>
Public Class Services
    Implements IDisposable

    Private ReadOnly _options As ServiceOptions
    Private ReadOnly _session As CadSession
    Private ReadOnly _sessionStarted As Boolean
    Private ReadOnly _vault As New VaultClient

    Public Sub New(application As Profile.Application, options As ServiceOptions)
        _options = options

        If options.UseCadSession Then
            _session = CadSession.Attach()
        End If

        If _session Is Nothing Then
            _session = New CadSession
            _sessionStarted = True
        End If
    End Sub

    Public Function GetService(Of T As Class)() As T
        Return New Object() {_session, _vault, _options}.OfType(Of T)().FirstOrDefault()
    End Function

    ''' <summary>
    ''' Ends the CAD session only when it was started here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _sessionStarted Then
            _session.Close()
        End If
    End Sub

End Class
