''' <summary>
''' The output of CWordProcessor's convert: Pdf, PdfA (PDF/A), Xps (exported) or Doc (saved).
''' </summary>
Public Enum WordFileFormat
    Pdf
    PdfA
    Xps
    Doc
End Enum

''' <summary>
''' Word's markup (revisions) modes; -1 leaves the document's mode as it is.
''' </summary>
Public Enum EMarkupMode
    Balloon = 0 'wdBalloonRevisions
    InLine = 1  'wdInLineRevisions
    Mixed = 2   'wdMixedRevisions
End Enum
