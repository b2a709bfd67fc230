' A stand-in for PowerPoint (see README.md), which these machines lack: the members of its object
' model that ValneRio calls, over real Open XML presentations (.pptx, .ppsx). It renders nothing,
' reads no binary .ppt or .pps, and copies no slide master between files: Design and ColorScheme are
' handed over as values only.
Namespace Microsoft.Office.Interop.PowerPoint

    Public Class Application
        Public ReadOnly Property Presentations As New Presentations

        Public Sub Quit()
        End Sub
    End Class

    Public Class Presentations
        Public Function Open(FileName As String, Optional [ReadOnly] As MsoTriState = MsoTriState.msoFalse,
                             Optional Untitled As MsoTriState = MsoTriState.msoFalse,
                             Optional WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            Return New Presentation(FileName)
        End Function
    End Class

    Public Class Presentation
        Friend ReadOnly Pkg As Package
        Friend ReadOnly Main As String
        Private FullName As String

        Friend Sub New(FileName As String)
            FullName = FileName
            Try
                Pkg = New Package(FileName)
                Main = Pkg.Target("", "officeDocument")
                If Root.Name <> GetXmlNamespace(p) + "presentation" Then Throw New IO.InvalidDataException()
            Catch ex As Exception When Not TypeOf ex Is IO.IOException
                Throw New IO.InvalidDataException(FileName & " is not an Open XML presentation package.", ex)
            End Try
        End Sub

        Friend ReadOnly Property Root As XElement
            Get
                Return Pkg.Xml(Main).Root
            End Get
        End Property

        ''' <summary>
        ''' The folder of the file, without a trailing separator.
        ''' </summary>
        Public ReadOnly Property Path As String
            Get
                Return IO.Path.GetDirectoryName(FullName)
            End Get
        End Property

        Public ReadOnly Property Slides As Slides
            Get
                Return New Slides(Me)
            End Get
        End Property

        Public ReadOnly Property Tags As Tags
            Get
                Return New Tags(Pkg, Main, Root)
            End Get
        End Property

        Public Sub Save()
            Pkg.Save(FullName)
        End Sub

        ''' <summary>
        ''' Saves under FileName, as a slide show when it ends in .ppsx and as a presentation else.
        ''' </summary>
        Public Sub SaveAs(FileName As String)
            FullName = FileName
            Pkg.SetContentType(Main, "application/vnd.openxmlformats-officedocument.presentationml." &
                               If(FileName.ToLower.EndsWith(".ppsx"), "slideshow", "presentation") & ".main+xml")
            Save()
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public Class Slides
        Implements IEnumerable

        Private ReadOnly Pres As Presentation

        Friend Sub New(Pres As Presentation)
            Me.Pres = Pres
        End Sub

        Private Function Ids() As List(Of XElement)
            Return Pres.Root.<p:sldIdLst>.<p:sldId>.ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Ids().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Slide
            Get
                Dim id = Ids()(Index - 1)
                Return New Slide(Pres, Pres.Pkg.Target(Pres.Main, id.@r:id), CInt(id.@id))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(1, Count).Select(Function(i) Item(i)).GetEnumerator()
        End Function

        ''' <summary>
        ''' Adds the slide that the last Slide.Copy put aside after the last slide, as Index -1 asks.
        ''' The copy takes the parts that the slide refers to, under new names, and the first slide
        ''' layout of this presentation; its own background is not carried over.
        ''' </summary>
        Public Function Paste(Optional Index As Integer = -1) As SlideRange
            Dim source = Slide.Clipboard
            Dim pkg = Pres.Pkg
            Dim part = pkg.NewName("ppt/slides/slide", ".xml")
            Dim master = pkg.Target(Pres.Main, Pres.Root.<p:sldMasterIdLst>.<p:sldMasterId>.First.@r:id)
            Dim layout = pkg.Target(master, pkg.Xml(master).Root.<p:sldLayoutIdLst>.<p:sldLayoutId>.First.@r:id)

            Dim relationships As New List(Of XElement)
            For Each relationship In source.Pres.Pkg.Relationships(source.Part).<rel:Relationship>
                Dim copy As New XElement(relationship)
                If copy.@Type.EndsWith("/slideLayout") Then
                    copy.@Target = "/" & layout
                ElseIf copy.@Type.EndsWith("/notesSlide") Then
                    Continue For
                ElseIf copy.@TargetMode <> "External" Then
                    copy.@Target = "/" & pkg.Copy(source.Pres.Pkg, Package.Resolve(source.Part, copy.@Target))
                End If
                relationships.Add(copy)
            Next
            Dim doc As New XDocument(source.Pres.Pkg.Xml(source.Part))
            doc.Root.<p:cSld>.<p:bg>.Remove()
            pkg.Put(part, doc)
            pkg.SetContentType(part, "application/vnd.openxmlformats-officedocument.presentationml.slide+xml")
            pkg.Relationships(part).Add(relationships)

            Dim id = Ids().Max(Function(e) CInt(e.@id)) + 1
            Pres.Root.<p:sldIdLst>.First.Add(<p:sldId id=<%= id %> r:id=<%= pkg.AddRelationship(Pres.Main, "slide", part) %>/>)
            Return New SlideRange(Pres, part, id)
        End Function
    End Class

    Public Class Slide
        ''' <summary>
        ''' The slide that Copy put aside for Slides.Paste.
        ''' </summary>
        Friend Shared Clipboard As Slide

        Friend ReadOnly Pres As Presentation
        Friend ReadOnly Part As String
        Public ReadOnly Property SlideID As Integer
        Public Property Design As New Design
        Public Property ColorScheme As New ColorScheme

        Friend Sub New(Pres As Presentation, Part As String, SlideID As Integer)
            Me.Pres = Pres
            Me.Part = Part
            Me.SlideID = SlideID
            Background = New ShapeRange(New List(Of Shape), New FillFormat(Me))
        End Sub

        Friend ReadOnly Property Xml As XElement
            Get
                Return Pres.Pkg.Xml(Part).Root
            End Get
        End Property

        Public Sub Copy()
            Clipboard = Me
        End Sub

        Public ReadOnly Property SlideIndex As Integer
            Get
                Return Pres.Root.<p:sldIdLst>.<p:sldId>.TakeWhile(Function(e) CInt(e.@id) <> SlideID).Count + 1
            End Get
        End Property

        Public ReadOnly Property Tags As Tags
            Get
                Return New Tags(Pres.Pkg, Part, Xml.<p:cSld>.First)
            End Get
        End Property

        Public ReadOnly Property Shapes As Shapes
            Get
                Return New Shapes(Shape.Children(Me, Xml.<p:cSld>.<p:spTree>.First))
            End Get
        End Property

        ''' <summary>
        ''' The slide's own background: msoFalse when the slide has one. Setting msoFalse gives the
        ''' slide an empty own background for Background.Fill to write, msoTrue drops it.
        ''' </summary>
        Public Property FollowMasterBackground As MsoTriState
            Get
                Return If(Xml.<p:cSld>.<p:bg>.Any, MsoTriState.msoFalse, MsoTriState.msoTrue)
            End Get
            Set(value As MsoTriState)
                Dim slide = Xml.<p:cSld>.First
                If value = MsoTriState.msoTrue Then
                    slide.<p:bg>.Remove()
                ElseIf Not slide.<p:bg>.Any Then
                    slide.AddFirst(<p:bg><p:bgPr><a:noFill/><a:effectLst/></p:bgPr></p:bg>)
                End If
            End Set
        End Property

        ''' <summary>
        ''' The same object each time it is read, so that what is set on its Fill holds.
        ''' </summary>
        Public ReadOnly Property Background As ShapeRange

        Public Property DisplayMasterShapes As MsoTriState
            Get
                Return If(Xml.@showMasterSp = "0", MsoTriState.msoFalse, MsoTriState.msoTrue)
            End Get
            Set(value As MsoTriState)
                Xml.@showMasterSp = If(value = MsoTriState.msoFalse, "0", Nothing)
            End Set
        End Property

        ''' <summary>
        ''' Writes the slide's background picture as it stands in the package: the stand-in is no
        ''' renderer, and with every shape hidden that picture is what an export shows.
        ''' </summary>
        Public Sub Export(FileName As String, FilterName As String)
            Dim picture = Xml.<p:cSld>.<p:bg>...<a:blip>.First.@r:embed
            IO.File.WriteAllBytes(FileName, Pres.Pkg.Bytes(Pres.Pkg.Target(Part, picture)))
        End Sub
    End Class

    Public Class SlideRange
        Inherits Slide

        Friend Sub New(Pres As Presentation, Part As String, SlideID As Integer)
            MyBase.New(Pres, Part, SlideID)
        End Sub
    End Class

    Public Class Design
    End Class

    Public Class ColorScheme
    End Class

    Public Class Shapes
        Private ReadOnly Items As List(Of Shape)

        Friend Sub New(Items As List(Of Shape))
            Me.Items = Items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Shape
            Get
                Return Items(Index - 1)
            End Get
        End Property

        Public Function Range() As ShapeRange
            Return New ShapeRange(Items, Nothing)
        End Function
    End Class

    Public Class ShapeRange
        Private ReadOnly Items As List(Of Shape)
        Public ReadOnly Property Fill As FillFormat

        Friend Sub New(Items As List(Of Shape), Fill As FillFormat)
            Me.Items = Items
            Me.Fill = Fill
        End Sub

        Public WriteOnly Property Visible As MsoTriState
            Set(value As MsoTriState)
                For Each item In Items
                    item.Properties.@hidden = If(value = MsoTriState.msoFalse, "1", Nothing)
                Next
            End Set
        End Property
    End Class

    Public Class Shape
        Private ReadOnly Slide As Slide
        Private ReadOnly Element As XElement

        Friend Sub New(Slide As Slide, Element As XElement)
            Me.Slide = Slide
            Me.Element = Element
        End Sub

        Friend Shared Function Children(Slide As Slide, Parent As XElement) As List(Of Shape)
            Return Parent.Elements.Where(Function(e) e.Name.Namespace = GetXmlNamespace(p) AndAlso
                                             {"sp", "grpSp", "graphicFrame", "cxnSp", "pic"}.Contains(e.Name.LocalName)).
                Select(Function(e) New Shape(Slide, e)).ToList()
        End Function

        ''' <summary>
        ''' p:cNvPr, which holds the shape's name and whether it is hidden.
        ''' </summary>
        Friend ReadOnly Property Properties As XElement
            Get
                Return Element.Elements.First.<p:cNvPr>.First
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Properties.@name
            End Get
        End Property

        Public ReadOnly Property Type As MsoShapeType
            Get
                Return If(Element.Name.LocalName = "grpSp", MsoShapeType.msoGroup, MsoShapeType.msoAutoShape)
            End Get
        End Property

        Public ReadOnly Property Tags As Tags
            Get
                Return New Tags(Slide.Pres.Pkg, Slide.Part, Element.Elements.First.<p:nvPr>.First)
            End Get
        End Property

        Public ReadOnly Property GroupItems As List(Of Shape)
            Get
                Return Children(Slide, Element)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The tags of a presentation, slide or shape, kept where PowerPoint keeps them: in a tags part
    ''' named from the p:custDataLst of Owner. Names are kept upper-case.
    ''' </summary>
    Public Class Tags
        Private ReadOnly Pkg As Package
        Private ReadOnly Part As String
        Private ReadOnly Owner As XElement

        Friend Sub New(Pkg As Package, Part As String, Owner As XElement)
            Me.Pkg = Pkg
            Me.Part = Part
            Me.Owner = Owner
        End Sub

        Private Function List(Create As Boolean) As XElement
            Dim reference = Owner.<p:custDataLst>.<p:tags>.FirstOrDefault
            If reference Is Nothing Then
                If Not Create Then Return <p:tagLst/>
                Dim name = Pkg.NewName("ppt/tags/tag", ".xml")
                Pkg.Put(name, New XDocument(<p:tagLst/>))
                Pkg.SetContentType(name, "application/vnd.openxmlformats-officedocument.presentationml.tags+xml")
                reference = <p:tags r:id=<%= Pkg.AddRelationship(Part, "tags", name) %>/>
                Dim customData = Owner.<p:custDataLst>.FirstOrDefault
                If customData Is Nothing Then
                    ' p:custDataLst stands before these in the presentation, p:cSld and p:nvPr.
                    customData = <p:custDataLst/>
                    Dim follower = Owner.Elements.FirstOrDefault(Function(e) {"kinsoku", "defaultTextStyle", "modifyVerifier", "controls", "extLst"}.Contains(e.Name.LocalName))
                    If follower Is Nothing Then Owner.Add(customData) Else follower.AddBeforeSelf(customData)
                End If
                customData.Add(reference)
            End If
            Return Pkg.Xml(Pkg.Target(Part, reference.@r:id)).Root
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List(False).<p:tag>.Count
            End Get
        End Property

        Public ReadOnly Property Name(Index As Integer) As String
            Get
                Return List(False).<p:tag>(Index - 1).@name
            End Get
        End Property

        Public ReadOnly Property Value(Index As Integer) As String
            Get
                Return List(False).<p:tag>(Index - 1).@val
            End Get
        End Property

        ''' <summary>
        ''' A new name is added after the others; an existing one takes the new value.
        ''' </summary>
        Public Sub Add(Name As String, Value As String)
            Dim tags = List(True)
            Dim tag = tags.<p:tag>.FirstOrDefault(Function(t) t.@name = Name.ToUpper)
            If tag Is Nothing Then
                tags.Add(<p:tag name=<%= Name.ToUpper %> val=<%= Value %>/>)
            Else
                tag.@val = Value
            End If
        End Sub

        Public Sub Delete(Name As String)
            List(False).<p:tag>.Where(Function(t) t.@name = Name.ToUpper).Remove()
        End Sub
    End Class

End Namespace
