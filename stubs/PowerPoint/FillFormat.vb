' A stand-in for PowerPoint (see README.md): the fill of a slide's own background (p:bg), read from
' and written to the slide's part.
Namespace Microsoft.Office.Interop.PowerPoint

    Public Class FillFormat
        ''' <summary>
        ''' The preset patterns by their MsoPatternType value, from msoPattern5Percent (1) on.
        ''' </summary>
        Private Shared ReadOnly Patterns As String() = {"", "pct5", "pct10", "pct20", "pct25", "pct30", "pct40", "pct50",
            "pct60", "pct70", "pct75", "pct80", "pct90", "dkHorz", "dkVert", "dkDnDiag", "dkUpDiag", "smCheck", "trellis",
            "ltHorz", "ltVert", "ltDnDiag", "ltUpDiag", "smGrid", "dotDmnd"}

        Private ReadOnly Slide As Slide
        Private Fore, Back As ColorFormat

        Friend Sub New(Slide As Slide)
            Me.Slide = Slide
        End Sub

        Private ReadOnly Property Current As XElement
            Get
                Return Slide.Xml.<p:cSld>.<p:bg>.<p:bgPr>.Elements.FirstOrDefault
            End Get
        End Property

        ''' <summary>
        ''' The colours of the fill in their order: a solid colour, the gradient's stops, or the
        ''' pattern's foreground and background.
        ''' </summary>
        Private Function Colors() As List(Of XElement)
            If Current Is Nothing Then Return New List(Of XElement)
            Return Current.Descendants.Where(Function(e) {"solidFill", "gs", "fgClr", "bgClr"}.Contains(e.Parent.Name.LocalName)).ToList()
        End Function

        ''' <summary>
        ''' Replaces the fill of the background that FollowMasterBackground = msoFalse gave the slide.
        ''' </summary>
        Private Sub Write(Fill As XElement)
            Slide.Xml.<p:cSld>.<p:bg>.<p:bgPr>.Elements.First.ReplaceWith(Fill)
        End Sub

        Public ReadOnly Property Type As MsoFillType
            Get
                Select Case Current?.Name.LocalName
                    Case "solidFill" : Return MsoFillType.msoFillSolid
                    Case "gradFill" : Return MsoFillType.msoFillGradient
                    Case "pattFill" : Return MsoFillType.msoFillPatterned
                    Case "blipFill" : Return If(Current.<a:tile>.Any, MsoFillType.msoFillTextured, MsoFillType.msoFillPicture)
                End Select
                Return MsoFillType.msoFillBackground
            End Get
        End Property

        ''' <summary>
        ''' A tiled picture is the only texture that the stand-in reads.
        ''' </summary>
        Public ReadOnly Property TextureType As MsoTextureType
            Get
                Return MsoTextureType.msoTextureUserDefined
            End Get
        End Property

        Public Property Visible As MsoTriState
            Get
                Return If(Current Is Nothing OrElse Current.Name.LocalName = "noFill", MsoTriState.msoFalse, MsoTriState.msoTrue)
            End Get
            Set(value As MsoTriState)
                If value = MsoTriState.msoFalse Then Write(<a:noFill/>)
            End Set
        End Property

        ''' <summary>
        ''' Read from the fill; once set, the colour that Solid, Patterned and the gradients write.
        ''' </summary>
        Public Property ForeColor As ColorFormat
            Get
                Return If(Fore, New ColorFormat(Colors.FirstOrDefault))
            End Get
            Set(value As ColorFormat)
                Fore = value
            End Set
        End Property

        Public Property BackColor As ColorFormat
            Get
                Return If(Back, New ColorFormat(If(Colors.Count > 1, Colors.Last, Nothing)))
            End Get
            Set(value As ColorFormat)
                Back = value
            End Set
        End Property

        Public Property Transparency As Single

        Public ReadOnly Property Pattern As MsoPatternType
            Get
                Return CType(Array.IndexOf(Patterns, Current.@prst), MsoPatternType)
            End Get
        End Property

        Public ReadOnly Property GradientColorType As MsoGradientColorType
            Get
                Return If(Current...<a:gs>.Count > 2, MsoGradientColorType.msoGradientPresetColors, MsoGradientColorType.msoGradientTwoColors)
            End Get
        End Property

        Public ReadOnly Property GradientStyle As MsoGradientStyle
            Get
                Return If(Current.<a:lin>.@ang = "5400000", MsoGradientStyle.msoGradientHorizontal, MsoGradientStyle.msoGradientVertical)
            End Get
        End Property

        Public ReadOnly Property GradientVariant As Integer
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property PresetGradientType As MsoPresetGradientType
            Get
                Return MsoPresetGradientType.msoPresetGradientMixed
            End Get
        End Property

        Public Sub Solid()
            Dim color As New XElement(ForeColor.Xml)
            color.<a:alpha>.Remove()
            If Transparency > 0 Then color.Add(<a:alpha val=<%= CInt((1 - Transparency) * 100000) %>/>)
            Write(<a:solidFill><%= color %></a:solidFill>)
        End Sub

        Public Sub Patterned(Pattern As MsoPatternType)
            Write(<a:pattFill prst=<%= Patterns(Pattern) %>><a:fgClr><%= ForeColor.Xml %></a:fgClr><a:bgClr><%= BackColor.Xml %></a:bgClr></a:pattFill>)
        End Sub

        ''' <summary>
        ''' Each gradient runs from ForeColor to BackColor, top to bottom for msoGradientHorizontal (horizontal bands)
        ''' and left to right else.
        ''' </summary>
        Private Sub Gradient(Style As MsoGradientStyle)
            Write(<a:gradFill rotWithShape="1">
                      <a:gsLst>
                          <a:gs pos="0"><%= ForeColor.Xml %></a:gs>
                          <a:gs pos="100000"><%= BackColor.Xml %></a:gs>
                      </a:gsLst>
                      <a:lin ang=<%= If(Style = MsoGradientStyle.msoGradientHorizontal, 5400000, 0) %> scaled="0"/>
                  </a:gradFill>)
        End Sub

        Public Sub TwoColorGradient(Style As MsoGradientStyle, [Variant] As Integer)
            Gradient(Style)
        End Sub

        Public Sub PresetGradient(Style As MsoGradientStyle, [Variant] As Integer, PresetGradientType As MsoPresetGradientType)
            Gradient(Style)
        End Sub

        Public Sub OneColorGradient(Style As MsoGradientStyle, [Variant] As Integer, Degree As Single)
            Gradient(Style)
        End Sub

        Public Sub PresetTextured(PresetTexture As MsoPresetTexture)
            Throw New NotSupportedException("The stand-in for PowerPoint has no preset textures.")
        End Sub

        ''' <summary>
        ''' A picture fill of the file, stretched over the slide.
        ''' </summary>
        Public Sub UserPicture(PictureFile As String)
            Dim pkg = Slide.Pres.Pkg
            Dim extension = IO.Path.GetExtension(PictureFile).ToLower
            Dim name = pkg.NewName("ppt/media/image", extension)
            pkg.Put(name, IO.File.ReadAllBytes(PictureFile))
            pkg.SetContentType(name, "image/" & extension.Substring(1))
            Write(<a:blipFill><a:blip r:embed=<%= pkg.AddRelationship(Slide.Part, "image", name) %>/><a:stretch><a:fillRect/></a:stretch></a:blipFill>)
        End Sub
    End Class

    ''' <summary>
    ''' A colour, kept as the DrawingML colour element that it was read from.
    ''' </summary>
    Public Class ColorFormat
        Friend ReadOnly Xml As XElement

        Friend Sub New(Xml As XElement)
            Me.Xml = Xml
        End Sub
    End Class

End Namespace
