' Stand-in for the PDFPlus interop types (App, AppClass, DVDoc and the document GetDDDoc gives), not
' the program's code: only the members NuanceHelper calls. Calls are recorded in the stub journal
' (see StubJournal).
Imports System.IO
Imports System.Runtime.InteropServices
Imports Stubs

<Assembly: ImportedFromTypeLib("PDFPlus")>

Public Interface App
    Function Hide() As Boolean
    Function [Exit]() As Boolean
End Interface

Public Class AppClass : Implements App
    Public Function Hide() As Boolean Implements App.Hide
        Return True
    End Function

    Public Function [Exit]() As Boolean Implements App.Exit
        Journal.Record("Exit")
        Return True
    End Function
End Class

Public Class DVDoc
    Private m_sFile As String

    ''' <summary>
    ''' Throws when the file is missing or not a PDF.
    ''' </summary>
    Public Function Open(ByVal sFile As String) As Boolean
        If Not File.Exists(sFile) OrElse Not File.ReadAllText(sFile).StartsWith("%PDF") Then Throw New COMException("Unable to open '" & sFile & "'.")
        Me.m_sFile = sFile
        Journal.Record("Open", "File=" & sFile, "Pages=" & StubDocument.PdfPageCount(sFile))
        Return True
    End Function

    Public Function Close(ByVal nFlags As Integer) As Boolean
        Journal.Record("Close", "File=" & Me.m_sFile)
        Return True
    End Function

    Public Function GetDDDoc() As DDDoc
        If IsNothing(Me.m_sFile) Then Throw New COMException("No document is open.")
        Return New DDDoc(Me.m_sFile)
    End Function

    ''' <summary>
    ''' Prints zero-based pages nFrom to nTo, which must lie in the document, on the current default
    ''' printer.
    ''' </summary>
    Public Function PrintPagesSilent(ByVal nFrom As Integer, ByVal nTo As Integer, ByVal nPSLevel As Integer, ByVal nBinaryOK As Integer, ByVal nShrinkToFit As Integer) As Boolean
        Dim nPages As Integer = GetDDDoc().GetNumPages()
        If nFrom < 0 Or nTo >= nPages Or nFrom > nTo Then Throw New COMException("Pages " & nFrom & "-" & nTo & " are not in the document (" & nPages & " pages).")
        Journal.Record("PrintPagesSilent", "Printer=" & Journal.DefaultPrinterName(), "Pages=" & nFrom & "-" & nTo, "PSLevel=" & nPSLevel, "BinaryOK=" & nBinaryOK, "ShrinkToFit=" & nShrinkToFit)
        Return True
    End Function
End Class

Public Class DDDoc
    Private m_sFile As String

    Friend Sub New(ByVal sFile As String)
        Me.m_sFile = sFile
    End Sub

    Public Function GetNumPages() As Integer
        Return StubDocument.PdfPageCount(Me.m_sFile)
    End Function
End Class
