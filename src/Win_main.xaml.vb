' Runs a countdown timer window with a five-column grid of preset buttons built from the 設定 array,
' a separate minute picker window (Win60) and a target-clock-time button. Each way of starting
' ends in アラームセット, which stores the total seconds in 経過分母, resets 経過秒数 and starts a one-second
' DispatcherTimer. Each tick advances the count and refreshes the progress bar, taskbar progress
' and text, until TimerStop plays the end sound. Which sound plays depends on state set at start:
' 時報 for a clock time, 選択ボタン番号 for a preset, or -1 with 選択時間 and 選択分 for the picker.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Public Class Wpfタイマー
    Dim Timer秒 As DispatcherTimer
    ''' <summary>
    ''' Seconds counted since the current countdown started; compared against 経過分母, the countdown's
    ''' total length in seconds.
    ''' </summary>
    Dim 経過秒数 As Integer
    Dim 経過分母 As Integer
    ''' <summary>
    ''' Preset whose end sound TimerStop uses; -1 means the countdown was started from the minute
    ''' picker.
    ''' </summary>
    Dim 選択ボタン番号 As Integer = 0
    ''' <summary>
    ''' Index of the preset button drawn highlighted by ボタン表示Reset; -1 highlights none.
    ''' </summary>
    Dim 実行中Ix As Integer = -1
    Dim Win分選択 As Win60
    Dim 選択時間 As Integer
    Dim 選択分 As Integer
    Dim 選択ボタン色 As Color
    Dim 予定時刻 As DateTime
    Dim 開始時刻 As DateTime
    ''' <summary>
    ''' True only while a countdown to a chosen clock time runs; アラームセット(秒数) clears it, so starting
    ''' a preset or picker time replaces that mode.
    ''' </summary>
    Dim 時報 As Boolean = False
    ''' <summary>
    ''' Mouse position inside the button when it was pressed, so a dragged button keeps the same
    ''' grab offset under the cursor.
    ''' </summary>
    Dim 押した時のButton内位置 As Point
    Dim 押した時のIX As Integer = -1

    Public Sub New()
        InitializeComponent()
        ' Until a countdown is set, only the target-time button shows; button予定時刻_Click reads the
        ' hidden start-time text as the sign that nothing has run yet.
        Me.button予定時刻.Visibility = Visibility.Visible
        Me.textBlock開始時刻.Visibility = Visibility.Hidden
        Me.progressBar経過.Visibility = Visibility.Hidden
    End Sub
    Private Sub Wpfタイマー_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        選択ボタン色 = Color.FromRgb(255, 255, 200) '▲黄色

        ' Setting IsChecked here raises Checked or Unchecked, which applies Topmost; the Click
        ' handler that writes the setting back runs only on user clicks.
        Me.checkBox最前面.IsChecked = My.Settings.最前面
        Timer秒 = New DispatcherTimer(DispatcherPriority.Normal)
        Timer秒.Interval = New TimeSpan(0, 0, 1)
        AddHandler Timer秒.Tick, AddressOf Timer秒_Tick
        ' Settings must be read before ボタン生成, because each button's label comes from 設定.
        Read設定()
        ボタン生成()
        Me.checkBox分選択.IsChecked = My.Settings.分選択画面isOpen
        If My.Settings.分選択画面isOpen Then Open60分()
    End Sub

    Private Sub Wpfタイマー_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Stopping here keeps a tick from updating controls or sounding after the window starts
        ' closing.
        Timer秒.Stop()
        Timer秒.IsEnabled = False
    End Sub
    Private Sub Wpfタイマー_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        My.Settings.Save()
    End Sub
    Private Sub Timer秒_Tick(sender As Object, e As EventArgs)
        経過秒数 += 1
        経過表示()
        ' With a 3-second countdown the third tick makes 経過秒数 equal 経過分母, so the timer stops and
        ' the sound plays once.
        If 経過秒数 >= 経過分母 Then TimerStop()
    End Sub
    Private Sub TimerStop()
        Timer秒.Stop()
        ' The clock-time mode is checked first, because starting it leaves 選択ボタン番号 unchanged.
        If 時報 Then
            '■時報を鳴らす
            時報を鳴らす(予定時刻)
        Else
            '■ボタンを鳴らす
            If 選択ボタン番号 >= 0 Then
                With 設定(選択ボタン番号)
                    ' An empty sound file name passes only the preset's minute count to 数字を読む; its
                    ' hours and seconds are not passed.
                    Select Case .音file
                        Case ""
                            数字を読む(.timer分数)
                        Case Else
                            鳴らす(.音file, True, .timer分数)
                    End Select

                End With
            Else
                ' Hours are announced only when non-zero, so 0 hours 15 minutes gives just the
                ' minutes followed by "fun".
                If 選択時間 > 0 Then
                    数字を読む(選択時間)
                    音fileを鳴らす("jikan")
                End If
                数字を読む(選択分)
                音fileを鳴らす("fun")
            End If
        End If
    End Sub
    Private Sub 経過表示()
        Dim 残り秒数 As Integer = 経過分母 - 経過秒数
        progressBar経過.Value = 経過秒数
        ' The division is floating point, giving a 0-to-1 fraction; 30 of 120 seconds gives 0.25.
        Me.TaskBarItemInfo.ProgressValue = 経過秒数 / 経過分母
        textBlock経過.Text = 時間表記(経過秒数)
        textBlock残り.Text = 時間表記(残り秒数)
    End Sub
    ''' <summary>
    ''' Formats seconds, dropping zero parts and dropping seconds once there is an hour: 3725 gives
    ''' 1時間2分, 90 gives 1分30秒, 0 gives an empty string.
    ''' </summary>
    Private Function 時間表記(秒数 As Integer) As String
        Dim 分数 As Integer = 秒数 \ 60
        Dim 残り秒数 As Integer = 秒数 Mod 60
        Dim 時 As Integer = 分数 \ 60
        分数 = 分数 Mod 60
        Dim s As String = ""
        If 時 > 0 Then s = 時 & "時間"
        If 分数 > 0 Then s &= 分数 & "分"
        If 残り秒数 > 0 AndAlso 時 < 1 Then s &= 残り秒数 & "秒"
        Return s
    End Function
    Private Sub ボタン設定(n As Integer)
        For Each child In Grid1.Children
            ' Buttons are found by name: a "B" prefix followed by the preset index, as set in
            ' ボタン生成.
            If Mid(child.Name, 1, 1) = "B" Then
                Dim b = CType(child, Button)
                Dim ix As Integer = Val(Mid(child.Name, 2))
                If ix = n Then
                    b.Content = Getボタン表示(ix)
                End If
            End If
        Next
    End Sub
    Private Sub ボタン生成()
        ' Creates buttons for indexes 0 through ButtonMax, each placed by margin inside Grid1
        ' rather than by grid rows and columns.
        For ix As Integer = 0 To ButtonMax
            Dim b = New Button
            b.Name = "B" & ix
            b.Content = Getボタン表示(ix)
            b.Margin = IxToMargin(ix)
            b.VerticalAlignment = VerticalAlignment.Top
            b.HorizontalAlignment = HorizontalAlignment.Left
            b.Width = 74
            b.Height = 34
            b.Background = New SolidColorBrush(Getボタン色())
            AddHandler b.PreviewMouseRightButtonUp, AddressOf RightButtonUp
            AddHandler b.PreviewMouseMove, AddressOf B_PreviewMouseMove
            AddHandler b.PreviewMouseUp, AddressOf B_PreviewMouseUp
            AddHandler b.PreviewMouseDown, AddressOf B_PreviewMouseDown
            Grid1.Children.Add(b)
        Next
    End Sub
    Private Function IxToMargin(ix As Integer) As Thickness
        Dim x = IxToX(ix)
        Dim y = IxToY(ix)
        Return New Thickness(x, y, 0, 0)
    End Function
    Private Function IxToX(ix As Integer) As Integer
        ' Five buttons per row, 76 units apart for a 74-wide button; ix 7 gives x = 4 + 2 * 76 =
        ' 156.
        Return 4 + (ix Mod 5) * 76
    End Function
    Private Function IxToY(ix As Integer) As Integer
        ' Rows are 40 units apart for a 34-high button; ix 7 gives y = 4 + 1 * 40 = 44.
        Return 4 + (ix \ 5) * 40
    End Function
    Private Sub RightButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim n As Integer = Val(Mid(sender.Name, 2))
        RightButtonUp(n)
    End Sub
    Private Sub B_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        押した時のButton内位置 = e.GetPosition(sender)
        押した時のIX = SenderToIx(sender)
    End Sub
    Private Sub B_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs)
        ' A right-click edits the preset (RightButtonUp) and does not start it.
        If e.ChangedButton = MouseButton.Right Then Return
        Dim oldIx = SenderToIx(sender)
        Dim b = CType(sender, Button)
        ' Snapping the button back to its slot before hit-testing means a press and release
        ' without moving lands on the same button and counts as a click.
        b.Margin = IxToMargin(oldIx)
        Dim p = e.GetPosition(Grid1)
        Dim newIx = MousePtoIx(p)
        ' Releasing over no button just leaves the dragged button back in its slot.
        If newIx < 0 Then Return
        If oldIx = newIx Then
            実行中Ix = oldIx
            OnClick(oldIx)
        Else
            Button交換(oldIx, newIx)
        End If
        ボタン表示Reset()
    End Sub
    ''' <summary>
    ''' Only the settings are swapped, not the controls. The running and selected indexes follow
    ''' their setting, so the highlight and the end sound stay with the running preset.
    ''' </summary>
    Private Sub Button交換(ix As Integer, newIx As Integer)
        Dim a = 設定(ix)
        設定(ix) = 設定(newIx)
        設定(newIx) = a
        Select Case 実行中Ix
            Case ix
                実行中Ix = newIx
            Case newIx
                実行中Ix = ix
        End Select
        Select Case 選択ボタン番号
            Case ix
                選択ボタン番号 = newIx
            Case newIx
                選択ボタン番号 = ix
        End Select
    End Sub
    Private Function SenderToIx(sender As Object) As Integer
        Return Val(Mid(sender.Name, 2))
    End Function
    Private Sub B_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed Then
            Dim b = CType(sender, Button)
            Dim nowPos As Point = e.GetPosition(Me)
            ' Subtracting the grab offset keeps the cursor at the point of the button where it was
            ' pressed.
            Dim p = nowPos - 押した時のButton内位置
            b.Margin = New Thickness(p.X, p.Y, 0, 0)
        End If
    End Sub
    ''' <summary>
    ''' Hit-tests against each button's margin rectangle in Grid1 coordinates and returns its index,
    ''' or -1 when the point is over no button.
    ''' </summary>
    Private Function MousePtoIx(p As Point) As Integer
        For Each child In Grid1.Children
            If Mid(child.Name, 1, 1) = "B" Then
                Dim cb = CType(child, Button)
                Dim r As New Rect()
                r.X = cb.Margin.Left
                r.Y = cb.Margin.Top
                r.Width = cb.Width
                r.Height = cb.Height
                If r.Contains(p) Then Return SenderToIx(cb)
            End If
        Next
        Return -1
    End Function
    Private Sub ボタン表示Reset()
        For Each child In Grid1.Children
            If Mid(child.Name, 1, 1) = "B" Then
                Dim b = CType(child, Button)
                Dim ix As Integer = Val(Mid(child.Name, 2))
                ' The running preset is yellow and all others light blue; labels are rewritten
                ' too, which shows swapped settings after a drag.
                If ix = 実行中Ix Then
                    b.Background = New SolidColorBrush(選択ボタン色)
                Else
                    b.Background = New SolidColorBrush(Getボタン色())
                End If
                b.Content = Getボタン表示(ix)
            End If
        Next
    End Sub
    Private Function Getボタン色() As Color
        Return Color.FromArgb(127, 219, 238, 234) '薄水色
    End Function
    Private Function Getボタン表示(i As Integer) As String
        With 設定(i)
            Dim 秒数 As Integer = .timer秒数
            Dim 分数 As Integer = .timer分数
            Dim 時数 As Integer = .timer時数
            Dim s As String = ""
            If 時数 > 0 Then s &= 時数 & "時"
            If 分数 > 0 Then s &= 分数 & "分"
            If 秒数 > 0 Then s &= 秒数 & "秒"
            Return s
        End With
    End Function
    ''' <summary>
    ''' Total length in seconds; 1 hour 2 minutes 3 seconds gives 3723.
    ''' </summary>
    Private Function Getボタン秒数(i As Integer) As Integer
        With 設定(i)
            Dim 秒数 As Integer = .timer秒数
            Dim 分数 As Integer = .timer分数
            Dim 時数 As Integer = .timer時数
            Return 時数 * 3600 + 分数 * 60 + 秒数
        End With
    End Function
    Private Sub OnClick(i As Integer)
        ' A preset of zero length leaves the running countdown's end sound and title as they were.
        If Getボタン秒数(i) <= 0 Then Return
        選択ボタン番号 = i
        Dim s = 設定(i).名前
        If s = "" Then s = Getボタン表示(i)
        Me.Title = s
        アラームセット(Getボタン秒数(i))
        Win60Reset()
    End Sub
    Private Sub ボタン色設定(ix As Integer, 色 As Color)
        Dim b = CType(Me.FindName("B" & ix), Button)
        If IsNothing(b) Then Return
        b.Background.Opacity = 1.0
        b.Background = New SolidColorBrush(色)
    End Sub
    Private Sub アラームセット(秒数 As Integer)
        時報 = False
        アラームセット(Now, 秒数)
    End Sub
    Private Sub アラームセット(時刻 As DateTime, 秒数 As Integer)
        経過分母 = 秒数
        開始時刻 = 時刻
        予定時刻 = 開始時刻.AddSeconds(秒数)
        button予定時刻.Content = 時刻表現(予定時刻) & "▼"
        textBlock開始時刻.Text = "▼" & 時刻表現(開始時刻)
        progressBar経過.Maximum = 経過分母
        progressBar経過.Value = 0
        progressBar経過.Visibility = Visibility.Visible
        button予定時刻.Visibility = Visibility.Visible
        textBlock開始時刻.Visibility = Visibility.Visible
        経過秒数 = 0
        経過表示()
        Me.textBlock設定時間.Visibility = Visibility.Visible
        Me.textBlock設定時間.Text = "←" & 時間表記(経過分母) & "→"
        Timer秒.Start()
    End Sub
    Private Function 時刻表現(d As DateTime)
        ' 14:05:00 gives 14時5分 and 14:05:30 gives 14時5分30秒.
        If d.Second = 0 Then
            Return d.ToString("H時m分")
        Else
            Return d.ToString("H時m分s秒")
        End If
    End Function
    Private Sub RightButtonUp(n As Integer)
        Dim Win設定 As New Winボタン設定
        Win設定.Owner = Me
        ' Places the modal dialog near the clicked button; the caption height allows for the title
        ' bar above the grid.
        Win設定.Left = Me.Left + IxToX(n) + 40
        Win設定.Top = Me.Top + IxToY(n) + System.Windows.Forms.SystemInformation.CaptionHeight
        Win設定.設定番号 = n
        Win設定.ShowDialog()
        ボタン設定(n)
    End Sub

    Private Sub checkBox最前面_Checked(sender As Object, e As RoutedEventArgs) Handles checkBox最前面.Checked
        Me.Topmost = True
    End Sub

    Private Sub checkBox最前面_Unchecked(sender As Object, e As RoutedEventArgs) Handles checkBox最前面.Unchecked
        Me.Topmost = False
    End Sub

    Private Sub checkBox最前面_Click(sender As Object, e As RoutedEventArgs) Handles checkBox最前面.Click
        My.Settings.最前面 = Me.checkBox最前面.IsChecked.Value
    End Sub

    Private Sub checkBox分選択_Click(sender As Object, e As RoutedEventArgs) Handles checkBox分選択.Click
        My.Settings.分選択画面isOpen = Me.checkBox分選択.IsChecked.Value
        If My.Settings.分選択画面isOpen Then
            Open60分()
        Else
            Win分選択.Close()
        End If
    End Sub
    Private Sub Open60分()
        Win分選択 = New Win60
        With Win分選択
            .WindowStartupLocation = WindowStartupLocation.Manual
            .Top = Me.Top + Me.Height
            .Left = Me.Left
            .Owner = Me
            .単位 = "分"
            .用途 = "ア"c
            ' Gives the picker a reference back so a picked time can reach WhenClickFromWin60.
            .WinMain = Me
            .Show()
        End With
    End Sub
    Public Sub WhenClickFromWin60(時間 As Integer, 分 As Integer)
        選択時間 = 時間
        選択分 = 分
        ' 1 hour 30 minutes gives (60 + 30) * 60 = 5400 seconds.
        Dim 秒数 As Integer = (選択時間 * 60 + 選択分) * 60
        If 選択時間 > 0 Then
            Me.Title = 選択時間 & "時間" & 選択分 & "分"
        Else
            Me.Title = 選択分 & "分"
        End If
        選択ボタン番号 = -1
        実行中Ix = -1
        ボタン表示Reset()
        アラームセット(秒数)
    End Sub
    Private Sub Win60Reset()
        If My.Settings.分選択画面isOpen Then Win分選択.ReSetボタン背景()
    End Sub
    Private Sub Wpfタイマー_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        ' This keeps the picker attached below the main window as the main window moves.
        ' The window moves once before Loaded opens the picker, so the picker may not exist yet.
        If My.Settings.分選択画面isOpen = True AndAlso Win分選択 IsNot Nothing Then
            Win分選択.Top = Me.Top + Me.Height
            Win分選択.Left = Me.Left
        End If
    End Sub
    Private Sub button予定時刻_Click(sender As Object, e As RoutedEventArgs) Handles button予定時刻.Click
        ' The dialog works on a copy, so closing it without OK leaves the running countdown as it
        ' was.
        Dim 時刻 As DateTime = 予定時刻
        ' With no countdown yet the dialog starts at the next hour: at 14:25 that is 15:25,
        ' truncated to 15:00 below.
        If textBlock開始時刻.Visibility = Visibility.Hidden Then
            時刻 = Now.AddHours(1)
        End If

        時刻 = New DateTime(時刻.Year, 時刻.Month, 時刻.Day, 時刻.Hour, 0, 0)
        Dim w = New Win時刻入力
        w.Owner = Me
        w.comboBox時.Text = 時刻.Hour
        w.comboBox分.Text = 時刻.Minute
        w.ShowDialog()
        If Not w.OK Then Exit Sub
        時報 = True
        予定時刻 = New DateTime(時刻.Year, 時刻.Month, 時刻.Day, Val(w.comboBox時.Text), Val(w.comboBox分.Text), 0)
        開始時刻 = Now
        ' Only the time of day is compared, so a target earlier than now means tomorrow: at
        ' 23:40:00 a target of 0:10 gives 600 - 85200 = -84600, plus 86400 = 1800 seconds.
        Dim 秒数 As Integer = 総秒数(予定時刻) - 総秒数(開始時刻)
        If 秒数 < 0 Then
            秒数 += (24 * 60 * 60)
        End If

        アラームセット(開始時刻, 秒数)
        Me.Title = 時刻表現(予定時刻)
    End Sub
    Private Function 総秒数(t As Date) As Integer
        Return t.Second + t.Minute * 60 + t.Hour * 60 * 60
    End Function
    Private Sub Wpfタイマー_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Window位置確認()
    End Sub
    Private Sub Window位置確認()
        ' The window's centre decides whether it is on a screen, so a window partly off a screen
        ' is left where it is.
        Dim 真ん中の座標 As New Point(Left + Width * 0.5, Top + Height * 0.5)
        For Each s In System.Windows.Forms.Screen.AllScreens
            Dim tl = ToWinPoint(New System.Drawing.Point(s.Bounds.X, s.Bounds.Y))
            ' Width and height go through the same scaling as a point; at 150% a 1920 by 1080
            ' screen becomes 1280 by 720 units.
            Dim hw = ToWinPoint(New System.Drawing.Point(s.Bounds.Width, s.Bounds.Height))
            Dim b As New Rect With {
                .X = tl.X,
                .Y = tl.Y,
                .Width = hw.X,
                .Height = hw.Y
            }
            If b.Contains(真ん中の座標) Then Exit Sub
        Next
        ' When the centre lies on no screen, the window moves to the top-left of the primary
        ' screen.
        Left = 0
        Top = 0
    End Sub
    Private Function ToWinPoint(p As System.Drawing.Point) As Point
        Dim a As New Point(p.X, p.Y)
        ' Screen bounds come in device pixels while WPF positions use device-independent units, so
        ' points are converted with this window's device transform.
        Return PresentationSource.FromVisual(Me).CompositionTarget.TransformFromDevice.Transform(a)
    End Function
End Class
