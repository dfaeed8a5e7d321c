' Stand-in for the PDF viewer's automation objects (AcroExch.App, AcroExch.AVDoc, the PDDoc, its
' JavaScript object and print parameters), not its code: only the members AcrobatHelper calls.
' Calls are recorded in the stub journal (see StubJournal).
Imports System.IO
Imports System.Runtime.InteropServices
Imports Stubs

<Assembly: ImportedFromTypeLib("Acrobat")>

<ProgId("AcroExch.App")>
Public Class App
    Public Function Hide() As Boolean
        Return True
    End Function

    Public Function [Exit]() As Boolean
        Journal.Record("Exit")
        Return True
    End Function
End Class

<ProgId("AcroExch.AVDoc")>
Public Class AVDoc
    Private m_sFile As String

    ''' <summary>
    ''' False (as the viewer does) when the file is missing or not a PDF.
    ''' </summary>
    Public Function Open(ByVal szFullPath As String, ByVal szTempTitle As String) As Boolean
        If Not File.Exists(szFullPath) OrElse Not File.ReadAllText(szFullPath).StartsWith("%PDF") Then Return False
        Me.m_sFile = szFullPath
        Journal.Record("Open", "File=" & szFullPath, "Pages=" & StubDocument.PdfPageCount(szFullPath))
        Return True
    End Function

    Public Function Close(ByVal bNoSave As Boolean) As Boolean
        Journal.Record("Close", "File=" & Me.m_sFile, "NoSave=" & bNoSave)
        Return True
    End Function

    Public Function GetPDDoc() As Object
        If IsNothing(Me.m_sFile) Then Throw New COMException("No document is open.")
        Return New PDDoc(Me.m_sFile)
    End Function
End Class

Public Class PDDoc
    Friend m_sFile As String

    Friend Sub New(ByVal sFile As String)
        Me.m_sFile = sFile
    End Sub

    Public Function GetNumPages() As Integer
        Return StubDocument.PdfPageCount(Me.m_sFile)
    End Function

    Public Function GetJSObject() As Object
        Return New JSObject(Me)
    End Function
End Class

''' <summary>
''' The document's JavaScript object: getPrintParams and print.
''' </summary>
Public Class JSObject
    Private m_Doc As PDDoc

    Friend Sub New(ByVal oDoc As PDDoc)
        Me.m_Doc = oDoc
    End Sub

    Public Function getPrintParams() As Object
        Return New PrintParams(Me.m_Doc.GetNumPages())
    End Function

    ''' <summary>
    ''' Records one print job; pages are zero-based as the parameters carry them and must lie in the
    ''' document.
    ''' </summary>
    Public Sub print(ByVal pp As PrintParams)
        Dim nPages As Integer = Me.m_Doc.GetNumPages()
        If pp.firstPage < 0 Or pp.lastPage >= nPages Or pp.firstPage > pp.lastPage Then Throw New COMException("Pages " & pp.firstPage & "-" & pp.lastPage & " are not in the document (" & nPages & " pages).")
        Journal.Record("print", "Printer=" & pp.printerName, "Pages=" & pp.firstPage & "-" & pp.lastPage, "NumCopies=" & pp.NumCopies,
                       "Interactive=" & If(pp.interactive = InteractionLevels.m_nSilent, "silent", CStr(pp.interactive)),
                       "PageHandling=" & pp.pageHandling, "PrintAsImage=" & pp.printAsImage, "BitmapDPI=" & pp.bitmapDPI,
                       "Flags=" & PrintFlags.Names(pp.flags), "NUpAutoRotate=" & pp.nUpAutoRotate)
    End Sub
End Class

Public Class PrintParams
    Public printerName As String = ""
    Public interactive As Integer = 0
    Public pageHandling As Integer = 3
    Public printAsImage As Boolean = False
    Public bitmapDPI As Integer = 300
    Public flags As Integer = 0
    Public nUpAutoRotate As Boolean = False
    Public NumCopies As Integer = 1
    Public firstPage As Integer = 0
    Public lastPage As Integer
    Public ReadOnly constants As New PrintConstants

    Friend Sub New(ByVal nPages As Integer)
        Me.lastPage = nPages - 1
    End Sub
End Class

Public Class PrintConstants
    Public ReadOnly interactionLevel As New InteractionLevels
    Public ReadOnly flagValues As New PrintFlags
End Class

Public Class InteractionLevels
    Friend Const m_nSilent As Integer = 1
    Public ReadOnly silent As Integer = m_nSilent
End Class

Public Class PrintFlags
    Public ReadOnly setPageSize As Integer = &H1
    Public ReadOnly suppressCenter As Integer = &H2
    Public ReadOnly suppressRotate As Integer = &H4

    ''' <summary>
    ''' The names of the bits set in nFlags, e.g. "suppressCenter,setPageSize"; other bits as a number.
    ''' </summary>
    Friend Shared Function Names(ByVal nFlags As Integer) As String
        Dim oValues As New PrintFlags
        Dim aNames As New List(Of String)
        If (nFlags And oValues.suppressCenter) <> 0 Then aNames.Add("suppressCenter")
        If (nFlags And oValues.suppressRotate) <> 0 Then aNames.Add("suppressRotate")
        If (nFlags And oValues.setPageSize) <> 0 Then aNames.Add("setPageSize")
        Dim nRest As Integer = nFlags And Not (oValues.suppressCenter Or oValues.suppressRotate Or oValues.setPageSize)
        If nRest <> 0 Then aNames.Add(CStr(nRest))
        Return String.Join(",", aNames)
    End Function
End Class
