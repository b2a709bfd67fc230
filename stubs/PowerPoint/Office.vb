' A stand-in for PowerPoint's Office types (see README.md): the enumerations that ValneRio names,
' with the members it and the stand-in use, at PowerPoint's own values.
Namespace Microsoft.Office.Core

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum

    Public Enum MsoFillType
        msoFillSolid = 1
        msoFillPatterned = 2
        msoFillGradient = 3
        msoFillTextured = 4
        msoFillBackground = 5
        msoFillPicture = 6
    End Enum

    Public Enum MsoTextureType
        msoTexturePreset = 1
        msoTextureUserDefined = 2
    End Enum

    Public Enum MsoGradientColorType
        msoGradientOneColor = 1
        msoGradientTwoColors = 2
        msoGradientPresetColors = 3
    End Enum

    Public Enum MsoShapeType
        msoAutoShape = 1
        msoGroup = 6
    End Enum

    Public Enum MsoPresetTexture
        msoPresetTextureMixed = -2
    End Enum

    ''' <summary>
    ''' The stand-in reads and writes the first 24 patterns, which it names in FillFormat.
    ''' </summary>
    Public Enum MsoPatternType
        msoPatternMixed = -2
    End Enum

    Public Enum MsoGradientStyle
        msoGradientHorizontal = 1
        msoGradientVertical = 2
    End Enum

    Public Enum MsoPresetGradientType
        msoPresetGradientMixed = -2
    End Enum

End Namespace
