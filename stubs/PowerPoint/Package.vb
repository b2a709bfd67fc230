' A stand-in for PowerPoint (see README.md): the Open XML package behind a presentation, read
' whole into memory by Open and written back by Save and SaveAs. XML parts are parsed on first use
' and kept, so that every change made through the object model is saved with them.
Namespace Microsoft.Office.Interop.PowerPoint

    Friend Class Package
        Const RelationshipTypes As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/"

        Private ReadOnly Parts As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Docs As New Dictionary(Of String, XDocument)(StringComparer.OrdinalIgnoreCase)

        Sub New(FileName As String)
            Using zip As New IO.Compression.ZipArchive(IO.File.OpenRead(FileName))
                For Each entry In zip.Entries
                    Using s = entry.Open(), m As New IO.MemoryStream
                        s.CopyTo(m)
                        Parts(entry.FullName) = m.ToArray()
                    End Using
                Next
            End Using
        End Sub

        Sub Save(FileName As String)
            Using zip As New IO.Compression.ZipArchive(IO.File.Create(FileName), IO.Compression.ZipArchiveMode.Create)
                For Each name In Parts.Keys
                    Dim data = Bytes(name)
                    Using s = zip.CreateEntry(name).Open()
                        s.Write(data, 0, data.Length)
                    End Using
                Next
            End Using
        End Sub

        Function Bytes(Part As String) As Byte()
            Dim doc As XDocument = Nothing
            If Not Docs.TryGetValue(Part, doc) Then Return Parts(Part)
            Using m As New IO.MemoryStream
                doc.Save(m, SaveOptions.DisableFormatting)
                Return m.ToArray()
            End Using
        End Function

        Function Xml(Part As String) As XDocument
            If Not Docs.ContainsKey(Part) Then
                Docs(Part) = XDocument.Load(New IO.MemoryStream(Parts(Part)), LoadOptions.PreserveWhitespace)
            End If
            Return Docs(Part)
        End Function

        Sub Put(Part As String, Data As Byte())
            Parts(Part) = Data
            Docs.Remove(Part)
        End Sub

        Sub Put(Part As String, Doc As XDocument)
            Parts(Part) = Nothing
            Docs(Part) = Doc
        End Sub

        ''' <summary>
        ''' The first free name of the form Stem + number + Extension, as "ppt/slides/slide3.xml".
        ''' </summary>
        Function NewName(Stem As String, Extension As String) As String
            Dim n = 1
            While Parts.ContainsKey(Stem & n & Extension)
                n += 1
            End While
            Return Stem & n & Extension
        End Function

        ''' <summary>
        ''' Copies a part of another package into this one under a new name of the same kind.
        ''' </summary>
        Function Copy(Source As Package, Part As String) As String
            Dim extension = IO.Path.GetExtension(Part)
            Dim name = NewName(Part.Substring(0, Part.Length - extension.Length).TrimEnd("0123456789".ToCharArray()), extension)
            Put(name, Source.Bytes(Part))
            SetContentType(name, Source.ContentType(Part))
            Return name
        End Function

        ''' <summary>
        ''' The root of the part's relationships, made empty when it has none yet. The package
        ''' itself is the part "".
        ''' </summary>
        Function Relationships(Part As String) As XElement
            Dim i = Part.LastIndexOf("/"c)
            Dim name = Part.Substring(0, i + 1) & "_rels/" & Part.Substring(i + 1) & ".rels"
            If Not Parts.ContainsKey(name) Then
                Put(name, New XDocument(New XElement(GetXmlNamespace(rel) + "Relationships")))
            End If
            Return Xml(name).Root
        End Function

        ''' <summary>
        ''' The part that Part's relationship names, found by its Id or by the last word of its type.
        ''' </summary>
        Function Target(Part As String, IdOrType As String) As String
            Dim relationship = Relationships(Part).<rel:Relationship>.First(
                Function(r) r.@Id = IdOrType OrElse r.@Type = RelationshipTypes & IdOrType)
            Return Resolve(Part, relationship.@Target)
        End Function

        Shared Function Resolve(Part As String, Target As String) As String
            Return Uri.UnescapeDataString(New Uri(New Uri("http://package/" & Part), Target).AbsolutePath).Substring(1)
        End Function

        ''' <summary>
        ''' Adds a relationship of the given type from Part to Target and returns its Id.
        ''' </summary>
        Function AddRelationship(Part As String, Type As String, Target As String) As String
            Dim list = Relationships(Part)
            Dim n = 1
            While list.<rel:Relationship>.Any(Function(r) r.@Id = "rId" & n)
                n += 1
            End While
            list.Add(New XElement(GetXmlNamespace(rel) + "Relationship", New XAttribute("Id", "rId" & n),
                                  New XAttribute("Type", RelationshipTypes & Type), New XAttribute("Target", "/" & Target)))
            Return "rId" & n
        End Function

        Function ContentType(Part As String) As String
            Dim types = Xml("[Content_Types].xml").Root
            Dim found = types.<ct:Override>.FirstOrDefault(Function(o) String.Equals(o.@PartName, "/" & Part, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing Then
                found = types.<ct:Default>.First(Function(d) String.Equals("." & d.@Extension, IO.Path.GetExtension(Part), StringComparison.OrdinalIgnoreCase))
            End If
            Return found.@ContentType
        End Function

        Sub SetContentType(Part As String, Type As String)
            Dim types = Xml("[Content_Types].xml").Root
            types.<ct:Override>.Where(Function(o) String.Equals(o.@PartName, "/" & Part, StringComparison.OrdinalIgnoreCase)).Remove()
            types.Add(New XElement(GetXmlNamespace(ct) + "Override", New XAttribute("PartName", "/" & Part), New XAttribute("ContentType", Type)))
        End Sub

    End Class

End Namespace
