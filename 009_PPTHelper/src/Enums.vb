''' <summary>
''' Named screen positions and page orientations; PrinterDefault is -1, while Portright is 0 and
''' Landscape is 1.
''' </summary>
Public Enum Position

    left
    top
    right
    bottom
    center

End Enum

Public Enum EPageOrientation

    Portright   '= wdOrientPortrait
    Landscape   '= wdOrientLandscape
    PrinterDefault = -1

End Enum
