''' <summary>
''' Serves every user-visible string for both interface languages from a single lookup keyed by a
''' string name. GetText returns the Chinese text only when the language is Chinese and the English
''' text for any other value. Some Chinese strings are stored in Base64 and expanded by Decode on
''' each request. An unknown key comes back unchanged, so a misspelled key shows its own name on
''' screen instead of failing.
''' </summary>
Public NotInheritable Class UiText
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Converts Base64 text to bytes, then reads them as UTF-8. Invalid Base64 makes
    ''' Convert.FromBase64String throw a FormatException, which would surface from GetText at the
    ''' call site. Nothing is cached, so each call decodes again.
    ''' </summary>
    Private Shared Function Decode(base64Text As String) As String
        Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(base64Text))
    End Function

    ''' <summary>
    ''' Every branch is one If(language = Chinese, zh, en) expression, so adding a string means
    ''' adding one Case with both texts. The key strings here must match the literals the callers
    ''' pass.
    ''' </summary>
    Public Shared Function GetText(language As UiLanguage, key As String) As String
        Select Case key
            Case "LanguageButton"
                ' This key is the toggle button's caption, so it names the language the user would
                ' switch to, not the current one.
                Return If(language = UiLanguage.Chinese, "EN", "中文")
            Case "Subtitle"
                Return If(language = UiLanguage.Chinese,
                          "三维方向图分析与数据可视化工作台",
                          "3D radiation pattern analysis and data visualization")
            Case "WindowTitle"
                Return If(language = UiLanguage.Chinese, "3D 辐射方向图查看器", "3D Radiation Viewer")
            Case "ImportFiles"
                Return If(language = UiLanguage.Chinese, "+ 导入文件", "+ Import")
            Case "ExportMetrics"
                Return If(language = UiLanguage.Chinese, "导出指标", "Export")
            Case "DataFilesHeader"
                Return If(language = UiLanguage.Chinese,
                          "DATA FILES  /  数据文件",
                          "DATA FILES")
            Case "Apply"
                Return If(language = UiLanguage.Chinese, "确认", "Apply")
            Case "Ready"
                ' Status-bar strings share a leading bullet glyph, and the prefixes end in a colon
                ' so callers can append a file name or error text.
                Return If(language = UiLanguage.Chinese, "●  就绪", "●  Ready")

            Case "NoFileSelected"
                Return If(language = UiLanguage.Chinese, "尚未选择文件", "No files selected")
            Case "SelectDataFilesTitle"
                Return If(language = UiLanguage.Chinese, "请选择 3D 数据文件", "Select 3D data files")
            Case "SelectDataFilesFilter"
                ' These are file-dialog filters made of description|pattern pairs joined by "|".
                ' The first pair combines all three data extensions, and the last pair allows any
                ' file.
                Return If(language = UiLanguage.Chinese,
                          "方向图数据 (*.txt;*.3drp;*.json)|*.txt;*.3drp;*.json|TXT 文件 (*.txt)|*.txt|3DRP 文件 (*.3drp)|*.3drp|JSON 文件 (*.json)|*.json|所有文件 (*.*)|*.*",
                          "Pattern data (*.txt;*.3drp;*.json)|*.txt;*.3drp;*.json|TXT files (*.txt)|*.txt|3DRP files (*.3drp)|*.3drp|JSON files (*.json)|*.json|All files (*.*)|*.*")
            Case "ImportConfirmTitle"
                Return If(language = UiLanguage.Chinese,
                          Decode("5a+85YWl5pWw5o2u5paH5Lu2"),
                          "Import Data Files")
            Case "ImportConfirmMessage"
                ' The English text names the Yes (Keep) and No (Clear) choices, which match the
                ' captions returned for the "Keep" and "Clear" keys. The two must be changed
                ' together.
                Return If(language = UiLanguage.Chinese,
                          Decode("5piv5ZCm5L+d55WZ5LmL5YmN6YCJ5oup55qE5paH5Lu277yfDQrpgInmi6nigJzmmK8o5L+d55WZKeKAneWwhuS/neeVmeWOn+acieaWh+S7tuW5tui/veWKoO+8m+mAieaLqeKAnOWQpijmuIXnqbop4oCd5bCG5riF56m65Y6f5pyJ5paH5Lu244CC"),
                          "Keep previously selected files?" & Environment.NewLine & "Choose Yes (Keep) to append this selection, or No (Clear) to remove previous files.")
            Case "Keep"
                Return If(language = UiLanguage.Chinese, "是(保留)", "Yes (Keep)")
            Case "Clear"
                Return If(language = UiLanguage.Chinese, "否(清空)", "No (Clear)")
            Case "Cancel"
                Return If(language = UiLanguage.Chinese, "取消", "Cancel")
            Case "FilesSelected"
                Return If(language = UiLanguage.Chinese,
                          "●  文件已选择，点击列表中的文件开始读取",
                          "●  Files selected. Click a file in the list to load it.")

            Case "ExportNoFilesMessage"
                Return If(language = UiLanguage.Chinese,
                          "请先导入需要计算的文件。",
                          "Please import files before exporting metrics.")
            Case "ExportMetricsTitle"
                Return If(language = UiLanguage.Chinese, "导出指标", "Export Metrics")
            Case "ExportSaveTitle"
                Return If(language = UiLanguage.Chinese, "导出计算指标", "Export Calculated Metrics")
            Case "ExportCsvFilter"
                Return If(language = UiLanguage.Chinese, "CSV 文件 (*.csv)|*.csv", "CSV files (*.csv)|*.csv")
            Case "ExportPreparing"
                Return If(language = UiLanguage.Chinese,
                          "● 正在后台准备导出指标，主界面可继续操作",
                          "● Preparing metric export in the background. The main UI remains available.")
            Case "ExportFailedStatus"
                Return If(language = UiLanguage.Chinese, "● 指标导出失败", "● Metric export failed")

            Case "ExportFailedTitle"
                Return If(language = UiLanguage.Chinese, "导出失败", "Export Failed")
            Case "ExportErrorPrefix"
                ' Used as the first line of an error box, with the exception message added after
                ' it by the caller.
                Return If(language = UiLanguage.Chinese,
                          "导出指标时发生错误：",
                          "An error occurred while exporting metrics:")

            Case "LoadingPrefix"
                Return If(language = UiLanguage.Chinese, "●  正在读取：", "●  Loading: ")
            Case "ReadFailedStatus"
                Return If(language = UiLanguage.Chinese, "●  读取失败", "●  Load failed")
            Case "ReadFailedTitle"
                Return If(language = UiLanguage.Chinese, "读取失败", "Load Failed")
            Case "ReadErrorPrefix"
                Return If(language = UiLanguage.Chinese, "读取数据时发生错误：", "An error occurred while reading data:")

            Case "ExitTitle"
                Return If(language = UiLanguage.Chinese, "退出确认", "Exit Confirmation")
            Case "ExitMessage"
                Return If(language = UiLanguage.Chinese, "确定要退出程序吗？", "Are you sure you want to exit?")
            Case "Confirm"
                ' This is the confirm caption that ExportResultDialog uses on its OK button.
                Return If(language = UiLanguage.Chinese, "确定", "OK")

            Case "ExportResultTitle"
                Return If(language = UiLanguage.Chinese, "指标导出完成", "Metric Export Complete")
            Case "OpenExportFile"
                Return If(language = UiLanguage.Chinese, "打开导出文件", "Open File")
            Case "OpenFailedTitle"
                Return If(language = UiLanguage.Chinese, "打开失败", "Open Failed")
            Case "OpenExportFailedPrefix"
                ' ExportResultDialog joins this prefix and the exception message with a newline.
                Return If(language = UiLanguage.Chinese, "无法打开导出文件：", "Unable to open exported file:")
            Case "Empty3DPrompt"
                Return If(language = UiLanguage.Chinese, "请选择数据文件以显示 3D 图形", "Select a data file to display the 3D view")
            Case "InteractionHint"
                Return If(language = UiLanguage.Chinese, "拖动：旋转   滚轮：缩放", "Drag: Rotate   Wheel: Zoom")
            Case Else
                ' Returning the key keeps callers working when a key has no entry, though the raw
                ' key name then appears in the interface.
                Return key
        End Select
    End Function

End Class
