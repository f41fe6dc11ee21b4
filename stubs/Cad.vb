' Stand-in for the CAD system, a host program that is not rebuilt here. A document is an XML file:
' <Document><Property Name="PartNumber">P-100</Property><Reference>bolt.part</Reference></Document>,
' references relative to the document's folder. A running session to attach to exists when the
' environment variable CAD_ACTIVE_DOCUMENT names a document, which is active in it. Printing
' writes to PRINTER_SPOOL (else "spool" in the temp folder).

Namespace Cad

    Public Class CadSession
        Private ReadOnly _documents As New List(Of CadDocument)

        ''' <summary>
        ''' The running session, or Nothing when none runs.
        ''' </summary>
        Public Shared Function Attach() As CadSession
            Dim path = Environment.GetEnvironmentVariable("CAD_ACTIVE_DOCUMENT")
            If String.IsNullOrEmpty(path) Then Return Nothing
            Dim session As New CadSession
            session.Open(IO.Path.GetFullPath(path))
            Return session
        End Function

        Public ReadOnly Property Documents As IEnumerable(Of CadDocument)
            Get
                Return _documents.ToArray()
            End Get
        End Property

        ''' <summary>
        ''' The last opened document, or Nothing.
        ''' </summary>
        Public ReadOnly Property ActiveDocument As CadDocument
            Get
                Return _documents.LastOrDefault()
            End Get
        End Property

        Public Function Open(path As String) As CadDocument
            Dim document As New CadDocument(path)
            _documents.Add(document)
            Return document
        End Function

        Public Sub Close(document As CadDocument)
            _documents.Remove(document)
        End Sub

        ''' <summary>
        ''' Ends the session, closing its documents unsaved.
        ''' </summary>
        Public Sub Close()
            _documents.Clear()
        End Sub
    End Class

    Public Class CadDocument
        Private ReadOnly _xml As XDocument

        Public Sub New(path As String)
            _xml = XDocument.Load(path)
            Me.Path = path
        End Sub

        Public Property Path As String

        Public ReadOnly Property Name As String
            Get
                Return IO.Path.GetFileName(Path)
            End Get
        End Property

        ''' <summary>
        ''' The value of a property, or Nothing when the document has none of that name.
        ''' </summary>
        Public Function GetProperty(name As String) As String
            Return _xml.Root.Elements("Property").Where(Function(p) p.@Name = name).Select(Function(p) p.Value).FirstOrDefault()
        End Function

        Public Sub SetProperty(name As String, value As String)
            Dim element = _xml.Root.Elements("Property").FirstOrDefault(Function(p) p.@Name = name)
            If element Is Nothing Then
                _xml.Root.Add(<Property Name=<%= name %>><%= value %></Property>)
            Else
                element.Value = value
            End If
        End Sub

        ''' <summary>
        ''' The full paths of the documents this one references.
        ''' </summary>
        Public ReadOnly Property References As String()
            Get
                Return _xml.Root.Elements("Reference").Select(Function(r) Resolve(r.Value)).ToArray()
            End Get
        End Property

        ''' <summary>
        ''' Points the reference to the document at oldPath to relativePath, relative to the folder the document is saved in.
        ''' </summary>
        Public Sub ReplaceReference(oldPath As String, relativePath As String)
            For Each reference In _xml.Root.Elements("Reference").Where(Function(r) String.Equals(Resolve(r.Value), oldPath, StringComparison.OrdinalIgnoreCase))
                reference.Value = relativePath
            Next
        End Sub

        Private Function Resolve(reference As String) As String
            Return IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(Path), reference))
        End Function

        Public Sub Save()
            _xml.Save(Path)
        End Sub

        Public Sub SaveAs(newPath As String)
            _xml.Save(newPath)
            Path = newPath
        End Sub

        ''' <summary>
        ''' Writes the plain text rendering of the document (its name and properties): the stand-in for the CAD's translators.
        ''' </summary>
        Public Sub Export(fileName As String)
            File.WriteAllText(fileName, Render())
        End Sub

        ''' <summary>
        ''' Writes the rendering as printer/name.prn in the spool folder and returns that file's path.
        ''' </summary>
        Public Function Print(printer As String) As String
            Dim spool = If(Environment.GetEnvironmentVariable("PRINTER_SPOOL"), IO.Path.Combine(IO.Path.GetTempPath(), "spool"))
            Dim fileName = IO.Path.Combine(spool, printer, IO.Path.GetFileNameWithoutExtension(Path) & ".prn")
            Directory.CreateDirectory(IO.Path.GetDirectoryName(fileName))
            Export(fileName)
            Return fileName
        End Function

        Private Function Render() As String
            Dim lines = _xml.Root.Elements("Property").Select(Function(p) p.@Name & ": " & p.Value)
            Return String.Join(Environment.NewLine, {Name}.Concat(lines)) & Environment.NewLine
        End Function
    End Class

End Namespace
