Option Explicit On
Option Infer Off

Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Drives AutoCAD through late-bound COM. Members of m_AcApp and m_Drawing are resolved at run
''' time, so a misspelt member shows up only as an exception inside the Try blocks.
''' </summary>
Friend Class CACADProcessor : Inherits CCommon
    ' конст. для скорости вызова функции...
    ' а вообще они вколачиваются в код на месте вызова...
    Private Const acDemandLoadDisabled As Integer = 0
    ''' <summary>
    ''' Late-bound calls pass these as plain integers, so each one must equal the value of the
    ''' AutoCAD enum member with the same name.
    ''' </summary>
    Private Const acExtents As Integer = 1
    Private Const acScaleToFit As Integer = 0
    Private Const acPaperSpace As Integer = 0

    Private Const ac0degrees As Integer = &H0
    Private Const ac90degrees As Integer = &H1
    Private Const ac270degrees As Integer = &H3

    ' внутренние настройки...
    Private Const m_nCOMWaitingTime As Integer = 500 ' миллисекунды
    ''' <summary>
    ''' This is in seconds and is multiplied by 1000 at the Sleep, so 15 gives a 15000 ms pause
    ''' before reconnecting.
    ''' </summary>
    Private Const m_nTimeForAppCloseWaiting As Integer = 15 ' секунды

    '//////////////////////
    'ИСХОДНЫЕ ПОЛЯ (по умолчанию - параметры задания на печать)...
    ' COM объекты (типа 'Object' / они вызываются без 'CType')..
    Private m_AcApp As Object
    Private m_Drawing As Object
    ' уточнения травления по окончанию...
    Private m_bAutoCloseApp As Boolean = False
    ' версионные ProgID для AutoCAD...
    Private m_sACAD_ProgID As String = ""
    '//////////////////////

    ' входные переменные процесса печати...
    Public m_sPrinterName As String
    ''' <summary>
    ''' This is used as the loop bound in ProcessACADFile. Zero or a negative value plots
    ''' nothing, yet the run still reports success.
    ''' </summary>
    Public m_nCopiesToPrint As Integer = 0
    Public m_sDocumentFile As String
    Public m_bAutoRotatePage As Boolean = True

    ' разбираем наши аргументы...
    Public Function ACADHelperLoadCMD() As Boolean
        Dim arrArguments() As String
        ' результат операции...
        ACADHelperLoadCMD = False
        ' получаем аргументы...
        arrArguments = Environment.GetCommandLineArgs()
        ' сразу же ставим свой будущий путь - для того, чтобы логгировалась вся дальнейшая инфа...
        SetLogFilePath("no")

        ' check the correct input amaunt of arguments...
        If arrArguments.Length < 2 Then
            ' some kind of Error...
            MsgToConsole("ACADHelperLoadCMD(): Not enough quantity of arguments error!")
            ' conjunction done...
            Exit Function
        End If

        ' processing attr...
        m_sHelperAction = arrArguments.GetValue(1).ToString.ToLower
        ' только на печать подходит далее..
        If m_sHelperAction = m_sPRINT Then
            ' define what parameters we are ready to read....
            Dim nEstimatedQuantity As Integer = 7

            ' check again...
            If arrArguments.Length < nEstimatedQuantity Then
                ' some kind of Error...
                MsgToConsole("ACADHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & arrArguments.Length & " of " & nEstimatedQuantity & ".")
                ' conjunction done...
                Exit Function
            End If

            ' мы можем пробовать выполнить работу...
            ' INITIAL ARGUMENTS...
            m_sDocumentFile = CStr(arrArguments.GetValue(2))
            m_sPrinterName = CStr(arrArguments.GetValue(3))
            m_nCopiesToPrint = Convert.ToInt32(arrArguments.GetValue(4))
            ' The argument must be an integer string. "0" gives False, any other integer gives
            ' True, and text such as "true" throws a FormatException.
            m_bAutoRotatePage = Convert.ToBoolean(Convert.ToInt32(arrArguments.GetValue(5)))
            ' A count of 7 covers index 0, which is the program path, plus the six arguments
            ' read here.
            SetLogFilePath(arrArguments.GetValue(6).ToString.ToLower)
            ' message for logging must be done from SweetParameters for this file...

            ' ok pass...
            ACADHelperLoadCMD = True
        End If

        ' message for logging must be done from SweetParameters for this file...
        SpannedMsgToLog("ACADHelperLoadCMD() succeed.")
    End Function

    ' safe Quit() application...
    Public Sub CloseACADInstance()
        ' Each step has its own Try so that a failed Close or preference change does not skip
        ' Quit.
        SpannedMsgToLog("CloseACADInstance() begin")

        ' returning state...
        Try
            SpannedMsgToLog("CloseACADInstance - attempt to close all opened drawings")
            m_AcApp.Documents.Close()
        Catch ex As Exception
            ErrorMsgToLog("CloseACADInstance - 'm_AcApp.Documents.Close()' failed! Exception messgae: '" & ex.Message & "'")
            ' simply skip all other
        End Try

        Try
            m_AcApp.Preferences.System.ShowWarningMessages = False
            m_AcApp.Preferences.System.EnableStartupDialog = False
        Catch ex As Exception
            ErrorMsgToLog("CloseACADInstance - change visibility attempt failed! Exception messgae: '" & ex.Message & "'")
            ' simply skip all other
        End Try

        Try
            m_AcApp.Quit()
            ' If Quit throws, the release and the collection below are skipped as well.
            FinalReleaseComObject(m_AcApp)

            ' клиринг памяти...
            GC.Collect()
            ' Finalizers of released runtime callable wrappers run before this returns, not at
            ' some later point.
            GC.WaitForPendingFinalizers()
        Catch ex As Exception
            ErrorMsgToLog("CloseACADInstance() failed! Exception messgae: '" & ex.Message & "'")
            ' simply skip all other
        End Try

        SpannedMsgToLog("CloseACADInstance() end")
    End Sub

    ' основной метод запуска процесса...
    Public Function RequestACADInstanceEX() As Boolean
        ' returning state...
        RequestACADInstanceEX = False
        ' массив ProgID...
        Dim arrProgIDs() As String = New String() {"AutoCAD.Application", "AutoCAD.Application.20"}

        ' Once a ProgID has worked, a restart reuses only that one and does not fall back to
        ' the other entries.
        If m_sACAD_ProgID.Length > 0 Then
            Return RequestACADInstance(m_sACAD_ProgID)
        End If

        ' процедура определения кодтрольной строки...
        For Each sProgID As String In arrProgIDs
            ' The version-independent ProgID is tried before the versioned one.
            If RequestACADInstance(sProgID) Then
                ' запоминаем рабочий ProgID...
                m_sACAD_ProgID = sProgID

                ' conjunction done...
                RequestACADInstanceEX = True
                Exit Function
            End If
        Next
        'OUTING...
    End Function

    '##########

    ' предварительные установки загрузки ACAD-экзмепляра...
    Public Function RequestACADInstance(ByVal sProgID As String) As Boolean
        SpannedMsgToLog("RequestACADInstance::RequestACADInstance(...) entry point")

        ' ACAD's COM type
        Dim typACAD As Type

        ' get reference to COM object...
        Try
            SpannedMsgToLog("RequestACADInstance() - attempt to call GetTypeFromProgID('" & sProgID & "')")
            ' With throwOnError True, an unregistered ProgID lands in the Catch instead of
            ' returning Nothing.
            typACAD = GetTypeFromProgID(sProgID, True)
        Catch ex As Exception
            ErrorMsgToLog("RequestACADInstance failed! ACAD is not installed? Exception message: '" & ex.Message & "'")
            Return False
        End Try

        ' trying to get already executed ACAD instance
        Try
            SpannedMsgToLog("RequestACADInstance - Try use already executed ACAD instance")
            ' When attaching to a running instance, m_bAutoCloseApp stays False, so the normal
            ' end of ProcessACADFile does not quit it.
            m_AcApp = Marshal.GetActiveObject(sProgID)
        Catch exa As Exception
            ' other AutoCAD Instance is not executed...
            SpannedMsgToLog("RequestACADInstance - ACAD is not started? Exception message: '" & exa.Message & "'")

            ' going to start new instance than...
            Try
                SpannedMsgToLog("RequestACADInstance - Try call new ACAD instance")

                ' Note: started instance is executed headless by default
                m_AcApp = Activator.CreateInstance(typACAD, True)
            Catch exn As Exception
                SpannedMsgToLog("RequestACADInstance - 'CreateInstance(...)' exception message: '" & exn.Message & "'")
                ' exception seems to be because of COM-busy-waiting

                ' wait
                Dim i As Integer
                ' There are 20 attempts, each sleeping 500 ms first, so the wait is about 10 s
                ' before giving up. Only this retry path sets m_bAutoCloseApp, hides the
                ' window and applies the preferences.
                For i = 1 To 20
                    Try
                        ' sleep some time...
                        Thread.Sleep(m_nCOMWaitingTime)
                        SpannedMsgToLog("RequestACADInstance - Attempt " & i & " (of " & 20 & ") to connect to ACAD instance.")
                        ' get new active object reference...
                        m_AcApp = Marshal.GetActiveObject(sProgID)

                        ' сюда мы входим только в том случае, если не было инстансов у AutoCAD
                        ' нам необходимо запустить новый инстанс и настроить его (или нет?)
                        ' установка одних и тех же параметров запуска...
                        m_bAutoCloseApp = True
                        ' На время запуска AutoCAD'а примем решение по настройке
                        ' отображения ACADовского интерфейса посредством Visible и
                        ' Silent-запуском через NetworkHardASP
                        ' при этом параметры, конечо, можно освободить...
                        m_AcApp.Visible = False

                        'REGISTRY PREFERENCES...
                        ' отключение лишних сообщений...
                        m_AcApp.Preferences.System.ShowWarningMessages = False
                        ' отключение стартового диалога АСАДа
                        m_AcApp.Preferences.System.EnableStartupDialog = False
                        ' отключение подгрузки ссылок DWG
                        m_AcApp.Preferences.OpenSave.XrefDemandLoad = acDemandLoadDisabled

                        ' выходим из цикла - все, что надо - сделано...
                        Exit For
                    Catch exc As Exception
                        SpannedMsgToLog("RequestACADInstance - 'GetActiveObject(...)' exception message: '" & exc.Message & "'")
                        ' do nothing
                        ' scary busy activation
                    End Try
                Next
            End Try
        End Try

        ' успешным может считать только выполнение данного условия...
        Try
            ' Either branch returns False, so a reference still Nothing after the failed
            ' retries also ends as a failure.
            If Not IsComObject(m_AcApp) Then
                ' Something went wrong - we can't create a object instance!
                ErrorMsgToLog("RequestACADInstance(...) failed")
                Return False
            End If
        Catch ex As Exception
            ErrorMsgToLog("RequestACADInstance() failed! Exception in 'IsComObject()'. Exception message is: '" & ex.Message & "'")
            Return False
        End Try

        ' собственно, всю настройку мы проводить здесь не будем - ее сделаем в OpenDrawing()
        Try
            SpannedMsgToLog("RequestACADInstance - Attempt to disable 'Foreign DWG Files' message box")
            ' DWGCHECK is set on the active document. With none open, a throwaway document is
            ' added only to carry the setting, then closed unsaved and released.
            If m_AcApp.Documents.Count > 0 Then
                m_AcApp.ActiveDocument.SetVariable("DWGCHECK", 0)
            Else
                ' если нет открытых документов - без типа нового файла не обойтись...
                Dim test As Object = m_AcApp.Documents.Add()
                test.Activate()
                m_AcApp.ActiveDocument.SetVariable("DWGCHECK", 0)
                test.Close(False)
                FinalReleaseComObject(test)
            End If
        Catch ex As Exception
            ' A failure here is only logged, and the instance is still reported as usable.
            SpannedMsgToLog("ActiveDocument.SetVariable(DWGCHECK, 0) failed! Exception message: '" & ex.Message & "'")
            ' не вернет в любом случае
        End Try

        ' conjunction done...
        Return True
    End Function

    ' открытие определенного DWG-файла...
    Public Function OpenDrawing(ByRef sPath As String) As Boolean
        Try
            SpannedMsgToLog("OpenDrawing - Attempt to open file '" & sPath & "'")
            ' m_Drawing is replaced here. The previous reference, if any, is not released by
            ' this method.
            m_Drawing = m_AcApp.Documents.Open(sPath, False)

            ' wait while AutoCAD is loding drawing!
            Thread.Sleep(m_nCOMWaitingTime)
        Catch ex As Exception
            ErrorMsgToLog("OpenDrawing failed! Exception message: '" & ex.Message & "'")
            Return False
        End Try

        ' If IsComObject throws, the function falls through and returns the default False.
        Try
            ' Drawing was opened ok!
            Return IsComObject(m_Drawing)
        Catch ex As Exception
            ErrorMsgToLog("IsComObject() failed! Exception message: '" & ex.Message & "'")
        End Try
    End Function

    '##########

    ' main processor startup - cintainer-away...
    Public Function ProcessACADFile() As Boolean
        ' returning state...
        ProcessACADFile = False

        ' quick check of existing...
        If Not IsFileExists(m_sDocumentFile) Then
            ' some kind of Error...
            ErrorMsgToLog("ProcessACADFile(): Unable to find file '" & m_sDocumentFile & "'.")
            ' conjunction done...
            Exit Function
        End If

        ' разархивация...
        Dim sTmpDocumentFile As String
        ' From here on, the temporary path is what gets opened, and the failure exits below
        ' remove it.
        sTmpDocumentFile = GetProcessableDocumentFile(m_sDocumentFile, "ACADHelper")

        ' quick check of reley reading...
        If Not CanReadTheFile(sTmpDocumentFile) Then
            ' some kind of Error...
            ErrorMsgToLog("ProcessACADFile(): Unable to read from file '" & sTmpDocumentFile & "'.")
            ' wiping the temp file...
            RemoveFile(sTmpDocumentFile)
            ' conjunction done...
            Exit Function
        End If

        ' try to open AutoCAD for printing
        If Not RequestACADInstanceEX() Then
            ' AutoCAD can't be executed for unknown reason
            ErrorMsgToLog("ProcessACADFile - FAIL 01")
            RemoveFile(sTmpDocumentFile)
            Return False
        End If
        ' #########
        ' open document, too
        ' #########
        If Not OpenDrawing(sTmpDocumentFile) Then
            ' AutoCAD C&C. :-\
            ' what should we do? Restart ACAD and try to open the same document
            ' new silent version...
            CloseACADInstance()
            ' protection time...
            Thread.Sleep(m_nTimeForAppCloseWaiting * 1000)
            ' trying to open once again...
            If Not RequestACADInstanceEX() Then
                ' AutoCAD crushed? Emergency situation...
                ErrorMsgToLog("ProcessACADFile - FAIL 02")
                RemoveFile(sTmpDocumentFile)
                Return False
            End If

            ' trying to open drawing once again...
            If Not OpenDrawing(sTmpDocumentFile) Then

                ' fail to open file after AppRestart
                ErrorMsgToLog("ProcessACADFile - FAIL 03")

                ' - close App-instance
                If m_bAutoCloseApp Then
                    CloseACADInstance()
                End If

                ' - remove temp file
                RemoveFile(sTmpDocumentFile)

                ' - go out with fail
                Return False
            End If
        End If

        ' подготовка заданий на печать...
        Try
            ' ASPECTS - what we are going to print
            ' ASPECTS - "Settings" tab settings...

            ' what kind of print area should be choosen? Paper or Model...
            Dim oModelOrLayoutSpace As Object
            ' Any exception in this block is only logged. Plotting below still runs with
            ' whatever settings were applied before the failure.
            Dim oPlotObject As Object
            If (m_Drawing.ActiveSpace = acPaperSpace) Then
                ' paper space...
                oModelOrLayoutSpace = m_Drawing.PaperSpace
                ' Settings go to the Layout of whichever space is active, so the plot follows
                ' the space the drawing was saved in.
                oPlotObject = oModelOrLayoutSpace.Layout
            Else
                ' model space...
                oModelOrLayoutSpace = m_Drawing.ModelSpace
                oPlotObject = oModelOrLayoutSpace.Layout
            End If

            ' ASPECTS - "Plot options" list-clause
            ' complicated evidence:
            ' PlotType method documentaion.....
            ' http://documentation.autodesk.com/acadlt/2010/RUS/ACAD_API_WS/WSA8C0800C-7061-4401-8D5F-316982C6A87A.htm
            ' HINT: also do so, that background plotting would be turned off - see below about Registri
            oPlotObject.PlotType = acExtents

            ' ASPECTS - "Scale" list-clause
            ' HINT: "Fit to page" option should be taken into consideration...
            oPlotObject.UseStandardScale = True ' Custom-> False
            ' StandardScale is applied together with UseStandardScale = True set above.
            oPlotObject.StandardScale = acScaleToFit

            oPlotObject.CenterPlot = True

            ' PREPARING PRINTS TASKING...
            ' making new default:
            ' (no matter what size and topology it possess)
            If m_bAutoRotatePage Then
                ' Rotation is 0° only when the drawing is wider than tall and the printer
                ' reports Landscape. For example, Width 420 and Height 297 gives 0° on a
                ' landscape printer and 270° on a portrait one. Any other case also gets 270°.
                ' Because And does not short-circuit, the printer is always queried.
                Dim cPrinterInfo As New CPrinterInfo

                ' get paper orientation: Portrait or Landscape?
                ' if width is greater than height - turn 270 deg rotation to print/preview in Landscape
                If (m_Drawing.Width > m_Drawing.Height) And (cPrinterInfo.GetPaperOrientation(m_sPrinterName) = CorelHelper.CPrinterInfo.PageOrientation.Landscape) Then
                    ' Width > Height
                    ' Landscape
                    oPlotObject.PlotRotation = ac0degrees
                Else
                    ' Width < Height
                    ' Portrait
                    oPlotObject.PlotRotation = ac270degrees
                End If
            End If

            ' In AutoCAD 2005 and later, the Plot method can optionally be forced into the foreground,
            ' so that all other drawing objects are stopped before plotting proceeds. This is done by
            ' setting the value of the system variable BACKGROUND_PLOT to 0 (off). Note that if this
            ' system variable is unavailable, then the Active configuration in AutoCAD Plot Configuration (PCP/PC2)
            ' file is specified and warnings are suppressed when plotting

            ' AUTOCAD version ckech for BACKGROUND_PLOT compatibility...
            If Convert.ToSingle(m_AcApp.Version().Substring(0, _
                                m_AcApp.Version().IndexOf("."))) > 16 Then
                ' BACKGROUND_PLOT
                ' 0 Plotting is performed in the foreground. Object manipulation is not possible while the plot is in progress. Note that when the BACKGROUND_PLOT variable is set to a value of 0,
                ' if the drawing is plotted during Private Sub UnLoad, errors will occur if the application exits before Private Sub UnLoad has finished executing.
                m_Drawing.SetVariable("BACKGROUNDPLOT", 0)
                ' FILEDIA
                ' Controls the display of file navigation dialog boxes
                m_Drawing.SetVariable("FILEDIA", 0)
                ' CMDDIA
                ' Controls the display of dialog boxes when using commands (Dynamic Input)
                m_Drawing.SetVariable("CMDDIA", 0)
            End If
            ' Setup extra silent mode, otherwise AutoCAD can show few Error messages like:
            ' There are 1 Missing Fonts
            ' Only valid values are saved for the following fields.
            ' OK
            m_Drawing.Plot.QuietErrorMode = True

        Catch ex As Exception
            ErrorMsgToLog("ProcessACADFile - Printing preferences changing failed! Exception message: '" & ex.Message & "'")
        End Try

        ' PrinttingToTheDevice:
        Try
            Dim n As Integer
            ' Each copy is a separate PlotToDevice call. An exception stops the remaining
            ' copies and leaves ProcessACADFile False.
            For n = 1 To m_nCopiesToPrint
                ' PRINT PROCESS STARTS...
                ' actual printing...
                SpannedMsgToLog("ProcessACADFile - PlotToDevice(" & m_sPrinterName & ")")
                m_Drawing.Plot.PlotToDevice(m_sPrinterName)
                ' just an iterator...
                m_ProcessedPagesCounter += 1
            Next

            ' all done successfuly
            ProcessACADFile = True
        Catch ex As Exception
            ErrorMsgToLog("ProcessACADFile - Printing attempt failed! Exception message: '" & ex.Message & "'")
        End Try

        ' close
        Try
            ' The close runs whether or not printing succeeded. Close(False) discards the plot
            ' settings changed above.
            SpannedMsgToLog("ProcessACADFile - Attempt to close document")
            ' Close(False) = do not save changes
            m_Drawing.Close(False)

            ' FinalReleaseComObject added to protect ACAD from
            ' crashing because of a racing condition in its
            ' COM destruction
            FinalReleaseComObject(m_Drawing)
        Catch ex As Exception
            ErrorMsgToLog("ProcessACADFile - Close() failed! Exception message: '" & ex.Message & "'")
        End Try

        ' close AutoCAD-Application instance...
        If m_bAutoCloseApp Then
            ' Only an instance started by the retry path in RequestACADInstance is quit here.
            CloseACADInstance()
        End If

        ' remove temp file at the end only - printing object must be free...
        RemoveFile(sTmpDocumentFile)

        ' all done...
        Return ProcessACADFile
    End Function
End Class
