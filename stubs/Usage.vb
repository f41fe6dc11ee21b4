' Stand-in for the usage metering library: it records each use (name, version, start, end)
' through System.Diagnostics.Trace, prints nothing and never refuses. It is no licence check.

Namespace Usage

    Public Module Application
        Private _name As String
        Private _version As Version
        Private _started As DateTime

        Public Sub InitializeUsageProxy(name As String, version As Version, context As Object, callback As Object)
            _name = name
            _version = version
            _started = DateTime.Now
        End Sub

        Public Sub TerminateUsageProxy()
            Trace.WriteLine(String.Format("Usage: {0} {1} from {2:s} to {3:s}", _name, _version, _started, DateTime.Now))
        End Sub
    End Module

End Namespace

Namespace UsageProxy.CustomWorks6

    Public Class CommandLineApplication
        Implements IDisposable

        Private ReadOnly _version As String
        Private ReadOnly _started As DateTime = DateTime.Now

        Public Sub New(version As String)
            _version = version
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Trace.WriteLine(String.Format("Usage: CommandLineApplication {0} from {1:s} to {2:s}", _version, _started, DateTime.Now))
        End Sub
    End Class

End Namespace
