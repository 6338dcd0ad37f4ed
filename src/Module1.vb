' Keeps up to fifteen timer presets in a module-wide array, loads and saves them as a
' tab-separated text file under the application folder, and plays sounds. Read設定 fills 設定 from
' that file and Write設定 writes every entry back in the same field order. 鳴らす hands a file to a
' Windows Media Player COM object, or launches it if it is a shortcut, script or program. Spoken
' numbers and time announcements are built from per-number mp3 clips played one after another
' through MCI, and each clip blocks the caller until it finishes.
Imports System.Runtime.InteropServices


Module Module1
    ''' <summary>
    ''' This is the upper index, so 設定 holds entries 0 through 14, which is fifteen presets.
    ''' </summary>
    Public Const ButtonMax = 14
    Private Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer

    Public Structure S設定
        Public timer時数 As Integer
        Public timer分数 As Integer
        Public timer秒数 As Integer
        Public 音file As String
        Public 名前 As String
    End Structure
    Public 設定(ButtonMax) As S設定

    Public Sub Read設定()
        Dim lines() As String = Split(TextRead(GetSettingFilePath()), vbCrLf)

        ' At most fifteen lines are read and extra lines are ignored. If the file has fewer lines,
        ' the remaining entries keep their current values.
        For i As Integer = 0 To System.Math.Min(lines.Length - 1, ButtonMax)

            Dim s() As String = Split(lines(i), vbTab)
            ' Missing trailing fields leave the earlier values in place. Val reads leading digits
            ' and gives 0 for non-numeric text, so "5m" becomes 5.
            For j As Integer = 0 To s.Length - 1
                With 設定(i)
                    Select Case j
                        Case 0
                            .timer時数 = Val(s(0))
                        Case 1
                            .timer分数 = Val(s(1))
                        Case 2
                            .timer秒数 = Val(s(2))
                        Case 3
                            .音file = s(3)
                        Case 4
                            .名前 = s(4)
                    End Select
                End With
            Next
        Next
    End Sub
    Public Sub Write設定()
        Dim sb As New System.Text.StringBuilder
        ' Every one of the fifteen entries is written as five tab-separated fields ending in CRLF.
        ' The final CRLF makes Read設定 see a sixteenth empty line, which its loop bound skips.
        For i As Integer = 0 To ButtonMax
            With 設定(i)
                sb.Append(.timer時数.ToString() & vbTab)
                sb.Append(.timer分数.ToString() & vbTab)
                sb.Append(.timer秒数.ToString() & vbTab)
                sb.Append(.音file & vbTab)
                sb.Append(.名前 & vbCrLf)
            End With
        Next
        TextWrite(GetSettingFilePath(), sb.ToString())

    End Sub
    Private Function GetSettingFilePath() As String
        Return GetSettingFolder() & "\settings.tsv"
    End Function
    Public Function GetSoundFolder() As String
        Return GetSettingFolder() & "\sound"
    End Function
    Public Function GetSettingFolder() As String
        Return AppDomain.CurrentDomain.BaseDirectory & "\TimerSetting"
    End Function

    '--------------------
    Function TextRead(ByVal readFilePath As String) As String
        ' Any failure, including a missing file, returns an empty string. On a first run Read設定
        ' therefore parses one empty line and sets only entry 0's hour to 0.
        Dim s As String = ""
        Try
            Using sr As New System.IO.StreamReader(readFilePath, System.Text.Encoding.UTF8)
                s = sr.ReadToEnd()
            End Using
        Catch ex As Exception
            s = ""
        End Try
        Return s
    End Function
    Public Sub TextWrite(ByVal writeFilePath As String, ByVal 内容 As String)
        TextWrite(writeFilePath, 内容, System.Text.Encoding.UTF8)
    End Sub
    Public Sub TextWrite(ByVal writeFilePath As String, ByVal 内容 As String, _
            ByVal enco As System.Text.Encoding)
        Try
            ' False overwrites the file. Errors are shown in a message box rather than thrown, so
            ' the caller carries on as if the write succeeded.
            Using sw As New System.IO.StreamWriter(writeFilePath, False, enco)
                sw.Write(内容)
            End Using
        Catch ex As Exception
            System.Windows.MessageBox.Show(ex.Message, "TextWrite", _
                System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        End Try
    End Sub

    Public Sub ProcessStart(ByVal exePath As String)
        Try
            ' .NET starts a file without the shell unless told to; .url and .lnk need the shell.
            Process.Start(New ProcessStartInfo(exePath) With {.UseShellExecute = True})
        Catch ex As Exception
            MsgBox(exePath & vbCrLf & ex.Message, , "Process Start")
        End Try
    End Sub
    Public Sub 鳴らす(ByVal file As String, Optional 実行もする As Boolean = True, Optional 分数 As Integer = 0)
        ' The sound file 分指定数 reads the preset's minute count aloud.
        If file = "分指定数" Then
            数字を読む(分数)
        End If
        Try
            Dim path As String
            path = GetSoundFolder() & "\" & file
            ' A missing sound file gives only a beep.
            If Not System.IO.File.Exists(path) Then
                Beep()
                Return
            End If
            Dim ext As String = System.IO.Path.GetExtension(path).ToLower
            ' These file types are launched, not played, and only when 実行もする is true.
            If ext = ".url" OrElse ext = ".lnk" OrElse ext = ".bat" OrElse ext = ".cmd" OrElse ext = ".exe" Then
                'バッチファイルなど(MediaPlayerによる再生はできない)
                If 実行もする Then ProcessStart(path)
            Else
                'mp3など、MediaPlayerによる再生。
                MediaPlayer.URL = path
                ' play returns at once and playback runs on its own, unlike Fileを鳴らす, which waits
                ' for the sound to end.
                Call MediaPlayer.controls.play()
            End If
        Catch ex As Exception
            Beep()
        End Try
    End Sub
    Public Sub 音を止める()
    End Sub
    '----------------------------------------------------------------------------------
    Public Sub 数字を読む(ByVal n As Integer)
        Dim s1 As String, s2 As String = ""

        ' The number is split into tens and units. For 23: l=3, s1="20", which becomes "20_", and
        ' s2="3", so 20_.mp3 then 3.mp3 play. 40 and 7 each play a single clip.
        Dim l As Integer = n Mod 10
        If l = 0 Then
            s1 = n
        ElseIf n < 10 Then
            s1 = n
        Else
            s1 = n - l
            Select Case s1
                Case 10, 20, 50, 60, 80
                    s1 = s1 & "_"
            End Select
            s2 = l
        End If
        音fileを鳴らす(s1)
        If s2 <> "" Then
            音fileを鳴らす(s2)
        End If
    End Sub
    ''' <summary>
    ''' At 14:05 the clips are 10_, 4, ji, 5, fun. At 14:00 the minute is 0, so only the hour and ji
    ''' are spoken.
    ''' </summary>
    Public Sub 時報を鳴らす(ByVal 時刻 As Date)
        数字を読む(時刻.Hour)
        音fileを鳴らす("ji")
        Dim pun As Integer = 時刻.Minute
        If pun > 0 Then 分を読む(pun)
    End Sub
    Public Sub 分を読む(ByVal n As Integer)
        Dim s1 As String, s2 As String = ""

        Dim l As Integer = n Mod 10
        ' Whole tens use their own clip followed by "pun". For example, 30 plays 30t then pun.
        If l = 0 AndAlso n > 0 Then
            s1 = n & "t"
            音fileを鳴らす(s1)
            音fileを鳴らす("pun")
            Return
        End If

        ' For 25 the clips are 20, 5, fun. For 0 they are 0, fun.
        If n < 10 Then
            s1 = n.ToString()
        Else
            s1 = (n - l).ToString()
            Select Case n
                Case 10, 20, 50, 60, 80
                    s1 = s1 & "_"
            End Select
            s2 = l
        End If
        音fileを鳴らす(s1)
        If s2 <> "" Then 音fileを鳴らす(s2)
        音fileを鳴らす("fun")
    End Sub

    Private Sub DoEvents()
        ' A nested dispatcher frame is pushed, and it is ended by a Background-priority callback.
        ' Work queued at higher priority, such as input and rendering, therefore runs before this
        ' returns.
        Dim frame As New System.Windows.Threading.DispatcherFrame()
        Dim callback As New System.Windows.Threading.DispatcherOperationCallback(AddressOf ExitFrames)
        System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, callback, frame)
        System.Windows.Threading.Dispatcher.PushFrame(frame)
    End Sub

    Private Function ExitFrames(ByVal obj As Object) As Object
        CType(obj, System.Windows.Threading.DispatcherFrame).[Continue] = False
        Return Nothing
    End Function

    Public Sub 音fileを鳴らす(ByVal s As String)
        Try
            ' Number clips live in sound\number and are named by the strings built above, such as
            ' 20_.mp3.
            Dim path As String = GetSoundFolder() + "\number\" + s + ".mp3"
            If Not System.IO.File.Exists(path) Then
                Beep()
                Return
            End If
            Fileを鳴らす(path)
        Catch ex As Exception
            Beep()
        End Try
    End Sub

    '-------------------------------
    Private aliasName As String = "MediaFile"
    ''' <summary>
    ''' One player instance is created when the module initialises and is shared by every 鳴らす call.
    ''' </summary>
    Private ReadOnly MediaPlayer As Object = Activator.CreateInstance(Type.GetTypeFromProgID("WMPlayer.OCX.7"))     ' MediaPlayerオブジェクトを生成

    Public Sub Fileを鳴らす(ByVal fileName As String)
        ' Because the alias is fixed, only one clip can be open at a time. 音を停止する must close it
        ' before the next open with the same alias can succeed. If the open fails, nothing plays
        ' and no beep is given.
        Dim command As String = "open """ & fileName & """ type mpegvideo alias " & aliasName
        Dim returnValue As String = Nothing
        Dim result As Integer = mciSendString(command, returnValue, 0, IntPtr.Zero)
        If result = 0 Then
            command = "play " & aliasName           ' 音を再生する
            returnValue = Nothing
            result = mciSendString(command, returnValue, 0, IntPtr.Zero)
            ' The calling thread sleeps for the reported length plus 200 ms. Sounds in a sequence
            ' therefore play strictly one after another.
            Threading.Thread.Sleep(音の長さ(fileName) + 200)          ' 音が鳴り終わるまで待機する
            音を停止する()                          ' 音の再生をストップする
        End If
    End Sub

    Private Sub 音を停止する()
        Dim command As String = "stop " & aliasName
        Dim returnValue As String = Nothing
        Dim result As Integer = mciSendString(command, returnValue, 0, IntPtr.Zero)
        command = "close " & aliasName
        returnValue = Nothing
        result = mciSendString(command, returnValue, 0, IntPtr.Zero)
    End Sub

    Private Function 音の長さ(ByVal FileName As String) As Double
        ' MCI writes the length into this 255-character buffer. Val reads its leading digits, so
        ' if the query fails the buffer stays null characters, Val gives 0, and the wait is only
        ' 200 ms.
        Dim strLength As String = New String(Chr(0), 255)
        Dim strBuff As String = "status """ & FileName & """ length"
        Dim Result As Long = mciSendString(strBuff, strLength, Len(strLength), 0)
        Return Val(strLength)
    End Function

End Module
