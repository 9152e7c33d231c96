' Keeps a window that holds a web browser in step with an XML settings file stored next to the
' executable. On load it builds the settings and log paths, applies the file once, then starts a
' timer that polls the file's last-write time. When that time changes, the file is read again. The
' tab-joined values then set the window's position, size and visibility, the page shown, and
' whether the process ends. A debug switch in the same file decides whether log lines are written.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath

Public Class frmMiniHelpMain

    ''' <summary>
    ''' Holds the URL last given to the browser, so an unchanged URL is not reloaded each time
    ''' settings are applied.
    ''' </summary>
    Public strNowUrl As String = ""
    Public strDebug As String = ""
    Dim strFlag As String = ""

    ''' <summary>
    ''' Holds the last-write time last seen for the settings file, which each timer tick compares
    ''' against.
    ''' </summary>
    Dim BeforeFileDt As Date

    Public gSettingFile As String = ""
    Public gDebugFile As String = ""

    ''' <summary>
    ''' Opens the log, appends one timestamped Shift-JIS line and closes it on every call. It writes
    ''' nothing unless strDebug equals "TRUE" in any letter case.
    ''' </summary>
    Private Sub DebugLog(strMsg As String)
        If UCase(strDebug) = "TRUE" Then
            Dim sw As New StreamWriter(gDebugFile, True, System.Text.Encoding.GetEncoding("SHIFT_JIS"))
            sw.Write("[" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "]" & strMsg & vbCrLf)
            sw.Flush()
            sw.Close()
        End If
    End Sub

    Private Sub frmMiniHelpMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        gSettingFile = Path.Combine(Application.StartupPath, "VellaBexIni.xml")
        gDebugFile = Path.Combine(Application.StartupPath, "VellaBex_DebugLog.txt")
        strNowUrl = ""
        ReadAndSetSettingFiles()
        InitSettingFileWatch()
    End Sub
    Private Sub frmMiniHelpMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown

    End Sub

    Private Sub InitSettingFileWatch()
        ' The time is taken after the first read, so the initial load does not count as a change
        ' on the first tick.
        BeforeFileDt = File.GetLastWriteTime(gSettingFile)
        Timer1.Enabled = True
        DebugLog("監視を開始しました。")
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Application.DoEvents()

        '重要：更新されたかチェック
        Dim dt As Date = File.GetLastWriteTime(gSettingFile)
        ' Any difference, earlier or later, counts as a change. A time reset to Nothing after a
        ' failed read differs from the file's time, so the read is retried on later ticks.
        If BeforeFileDt <> dt Then
            '更新されていた

            '最終更新日時を保存
            BeforeFileDt = dt

            '設定をリロード
            ReadAndSetSettingFiles()

        End If

    End Sub

    Private Sub ExitSettingWatcher()

        DebugLog("監視を終了しました。")

    End Sub

    Private Sub ReadAndSetSettingFiles()
        Dim ret As String = getXmlInSettingAll()
        ' This line is logged before strDebug is set from ret, so whether it is written depends on
        ' the switch's previous value.
        DebugLog("ret:[" & ret & "]")
        ' The string is empty only when reading or loading the XML throws. Missing tags still yield
        ' six tabs. The stored write time is cleared so that the next tick reads the file again.
        If ret = "" Then
            BeforeFileDt = Nothing
            Exit Sub
        End If

        ' Fields come in a fixed order: Debug, Flag, Top, Left, Width, Height, Url. For example,
        ' "TRUE", "View", "10", "20", "300", "400" and a URL give Top 10 and Left 20.
        Dim rets() = Split(ret, vbTab)
        strDebug = rets(0)
        strFlag = rets(1)
        Dim strTop = rets(2)
        Dim strLeft = rets(3)
        Dim strWidth = rets(4)
        Dim strHeight = rets(5)
        Dim strUrl = rets(6)

        ' An empty value leaves that bound unchanged. A non-empty one goes through CInt, so "12.6"
        ' becomes 13 and non-numeric text throws out of this method.
        If strTop <> "" Then
            If Me.Top <> CInt(strTop) Then
                Me.Top = CInt(strTop)
            End If
        End If
        If strLeft <> "" Then
            If Me.Left <> CInt(strLeft) Then
                Me.Left = CInt(strLeft)
            End If
        End If
        If strWidth <> "" Then
            If Me.Width <> CInt(strWidth) Then
                Me.Width = CInt(strWidth)
            End If
        End If
        If strHeight <> "" Then

            If Me.Height <> CInt(strHeight) Then
                Me.Height = CInt(strHeight)
            End If
        End If

        ' Flag matching is case-sensitive. Any other value, including empty, leaves visibility and
        ' the page as they are.
        If strFlag = "Exit" Then
            '終了
            ExitSettingWatcher()
            End
        ElseIf strFlag = "Hide" Then
            '非表示
            Me.Visible = False
        ElseIf strFlag = "Show" Then
            '表示
            Me.Visible = True
        ElseIf strFlag = "View" Or strFlag = "Refresh" Then
            '表示＆再取得
            Me.Visible = True
            ' Only View and Refresh navigate, and Refresh with the URL already in strNowUrl does
            ' not reload.
            If strUrl <> "" Then
                Try
                    DebugLog("URL変更実行")

                    If strUrl <> strNowUrl Then
                        ' Text that New Uri cannot parse throws here. strNowUrl then stays
                        ' unchanged, so the same value is tried again on the next reload.
                        WebBrowser1.Url = New Uri(strUrl)

                        strNowUrl = strUrl
                    End If
                Catch ex As Exception
                    Exit Sub
                End Try
            End If
        End If

    End Sub
    ''' <summary>
    ''' Reads the whole file as UTF-8 and returns the inner text of the first node matching the
    ''' caller's XPath. A missing node and any read or parse error both give "".
    ''' </summary>
    Private Function getXmlInSetting(strTag As String) As String
        Dim strFile As String = gSettingFile
        Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim xmlNode As XmlNode
        Dim strReturnText As String = ""

        Try
            'XMLファイルを開く
            Dim fs As New FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            ' The stream shares read and write access, so another program holding the file open
            ' for writing does not block this read.
            Dim tr As TextReader
            tr = New StreamReader(fs, System.Text.Encoding.GetEncoding("UTF-8"))
            Dim xmlString As String
            xmlString = tr.ReadToEnd()
            tr.Close()

            xmlDoc.LoadXml(xmlString)
            xmlNode = xmlDoc.SelectSingleNode(strTag)
            If xmlNode Is Nothing Then
                strReturnText = ""
            Else
                strReturnText = xmlNode.InnerText
            End If


        Catch ex As Exception
            strReturnText = ""
        End Try

        Return strReturnText
    End Function
    ''' <summary>
    ''' Reads the file the same way, but looks up seven elements anywhere in the document and joins
    ''' their texts with tabs in the order the caller splits. A missing element adds an empty field,
    ''' while a value containing a tab shifts every later field.
    ''' </summary>
    Private Function getXmlInSettingAll() As String

        Dim strFile As String = gSettingFile
        Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim xmlNode As XmlNode
        Dim strReturnText As String = ""

        Try
            'XMLファイルを開く
            Dim fs As New FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim tr As TextReader
            tr = New StreamReader(fs, System.Text.Encoding.GetEncoding("UTF-8"))
            Dim xmlString As String
            xmlString = tr.ReadToEnd()
            tr.Close()

            xmlDoc.LoadXml(xmlString)
            xmlNode = xmlDoc.SelectSingleNode("//Debug")
            If xmlNode Is Nothing Then
                strReturnText = ""
            Else
                strReturnText = xmlNode.InnerText
            End If

            xmlNode = xmlDoc.SelectSingleNode("//Flag")
            If xmlNode Is Nothing Then
                strReturnText = strReturnText & vbTab & ""
            Else
                strReturnText = strReturnText & vbTab & xmlNode.InnerText
            End If

            xmlNode = xmlDoc.SelectSingleNode("//Top")
            If xmlNode Is Nothing Then
                strReturnText = strReturnText & vbTab & ""
            Else
                strReturnText = strReturnText & vbTab & xmlNode.InnerText
            End If

            xmlNode = xmlDoc.SelectSingleNode("//Left")
            If xmlNode Is Nothing Then
                strReturnText = strReturnText & vbTab & ""
            Else
                strReturnText = strReturnText & vbTab & xmlNode.InnerText
            End If

            xmlNode = xmlDoc.SelectSingleNode("//Width")
            If xmlNode Is Nothing Then
                strReturnText = strReturnText & vbTab & ""
            Else
                strReturnText = strReturnText & vbTab & xmlNode.InnerText
            End If

            xmlNode = xmlDoc.SelectSingleNode("//Height")
            If xmlNode Is Nothing Then
                strReturnText = strReturnText & vbTab & ""
            Else
                strReturnText = strReturnText & vbTab & xmlNode.InnerText
            End If

            xmlNode = xmlDoc.SelectSingleNode("//Url")
            If xmlNode Is Nothing Then
                strReturnText = strReturnText & vbTab & ""
            Else
                strReturnText = strReturnText & vbTab & xmlNode.InnerText
            End If

        Catch ex As Exception
            ' Any exception discards the partial result built so far.
            strReturnText = ""
        End Try

        Return strReturnText
    End Function

End Class
