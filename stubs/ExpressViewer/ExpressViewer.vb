' Stand-in for the DWF viewer's ActiveX control (AxExpressViewerDll.AxCExpressViewerControl, the
' control ExpressViewerDll.CExpressViewerControl and its document handler), not its code: only the
' members DRHelper calls. Calls are recorded in the stub journal (see StubJournal).
Imports System.Runtime.InteropServices
Imports Stubs

<Assembly: ImportedFromTypeLib("ExpressViewerDll")>

Namespace Global.AxExpressViewerDll
    Public Class AxCExpressViewerControl
        Inherits System.Windows.Forms.AxHost
        Private ReadOnly m_oViewer As New ExpressViewerDll.CExpressViewerControl()

        Public Sub New()
            MyBase.New("EF770335-74EE-4439-B877-D76B0B461DAC")
        End Sub

        Public Shadows Function GetOcx() As Object
            Return Me.m_oViewer
        End Function

        ' Mono's AxHost makes no window and cannot be shown: the stand-in stays windowless.
        Protected Overrides Sub CreateHandle()
        End Sub

        Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        End Sub
    End Class
End Namespace

Public Class CExpressViewerControl
    Private m_sSourcePath As String
    Private m_oDocument As EPlotDocumentHandler

    ''' <summary>
    ''' Setting it loads the file (its pages: see StubDocument).
    ''' </summary>
    Public Property SourcePath As String
        Get
            Return Me.m_sSourcePath
        End Get
        Set(ByVal value As String)
            Me.m_oDocument = New EPlotDocumentHandler(value)
            Me.m_sSourcePath = value
            Journal.Record("SourcePath", "File=" & value, "Pages=" & Me.m_oDocument.m_aPages.Count)
        End Set
    End Property

    Public ReadOnly Property DocumentHandler As Object
        Get
            Return Me.m_oDocument
        End Get
    End Property
End Class

Public Class EPlotDocumentHandler
    Implements EPlotViewer.IAdEPlotViewer
    Friend m_sFile As String
    Friend m_aPages As List(Of String)

    Friend Sub New(ByVal sFile As String)
        Me.m_sFile = sFile
        Me.m_aPages = StubDocument.Pages(sFile)
    End Sub

    ''' <summary>
    ''' Prints the loaded file on the printer that is the default now.
    ''' </summary>
    Public Sub SimplePrint(ByVal bShowDialog As Boolean, ByVal bPrint As Boolean) Implements EPlotViewer.IAdEPlotViewer.SimplePrint
        Journal.Record("SimplePrint", "File=" & Me.m_sFile, "Printer=" & Journal.DefaultPrinterName(), "Pages=" & Me.m_aPages.Count, "ShowDialog=" & bShowDialog, "Print=" & bPrint)
    End Sub
End Class
