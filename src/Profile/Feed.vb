Imports SolbeLia.Interfaces.Application

Namespace Profile

    ''' <summary>
    ''' A message of the application at a trace level (Error, Warning, Info or Verbose).
    ''' </summary>
    Public Class Feed
        Implements IFeed

        Public Sub New(level As TraceLevel, message As String)
            Me.Level = level
            Me.Message = message
        End Sub

        Public ReadOnly Property Level As TraceLevel Implements IFeed.Level

        Public ReadOnly Property Message As String Implements IFeed.Message

        ''' <summary>
        ''' Gives &lt;Feed Level="Info"&gt;message&lt;/Feed&gt;.
        ''' </summary>
        Public Function ToXml() As XElement Implements IFeed.ToXml
            Return <Feed Level=<%= Level.ToString() %>><%= Message %></Feed>
        End Function

    End Class

End Namespace
