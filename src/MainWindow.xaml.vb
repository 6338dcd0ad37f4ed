' A preset countdown timer window: on load it reads the saved presets and builds one button per
' preset, laid out five to a row. Releasing the left button on a preset starts a one-second
' DispatcherTimer countdown through OnClick and アラームセット, and each tick advances the elapsed count,
' the progress bar, the taskbar progress and the elapsed and remaining text until the total is
' reached and the preset's sound plays. Dragging a button onto another swaps the two presets, and
' a right-click opens the edit dialog for that preset. The elapsed and total seconds, the selected
' index, the running index and the press offset are shared by these handlers.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class MainWindow

    ''' <summary>
    ''' Created in Loaded rather than in the constructor; it ticks once a second on the UI thread.
    ''' </summary>
    Private Timer秒 As DispatcherTimer
    ''' <summary>
    ''' Counts up from 0 after each start; 経過分母 holds the total seconds of the current countdown and
    ''' is also the progress bar maximum.
    ''' </summary>
    Private 経過秒数 As Integer
    Private 経過分母 As Integer
    ''' <summary>
    ''' Index of the last started preset; the tick uses it to pick the sound, and a negative value
    ''' falls back to Beep.
    ''' </summary>
    Private 選択ボタン番号 As Integer = 0
    ''' <summary>
    ''' -1 means no button is marked; ボタン表示Reset paints the button with this index white.
    ''' </summary>
    Private 実行中Ix As Integer = -1
    ''' <summary>
    ''' Offset of the cursor inside the button at press time, so a drag keeps the grabbed point
    ''' under the cursor.
    ''' </summary>
    Private 押した時のButton内位置 As System.Windows.Point
    Private 押した時のIX As Integer = -1

    Public Sub New()


        ' この呼び出しは、デザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

        textBlock予定時刻.Visibility = Visibility.Hidden
        ' These stay hidden until the first countdown; アラームセット makes them visible.
        textBlock開始時刻.Visibility = Visibility.Hidden
        progressBar経過.Visibility = Visibility.Hidden
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Timer秒 = New DispatcherTimer(DispatcherPriority.Normal)
        Timer秒.Interval = New System.TimeSpan(0, 0, 1)
        AddHandler Timer秒.Tick, AddressOf Timer秒_Tick

        ' Presets must be read before the buttons are built, because each label comes from 設定.
        Read設定()
        ボタン生成()
    End Sub

    Private Sub Timer秒_Tick(sender As Object, e As EventArgs)
        経過秒数 += 1
        経過表示()

        ' With >=, a 90-second countdown stops on the 90th tick.
        If 経過秒数 >= 経過分母 Then
            Timer秒.Stop()
            If 選択ボタン番号 >= 0 Then
                鳴らす(設定(選択ボタン番号).音file, True, 設定(選択ボタン番号).timer分数)
            Else
                Beep()
            End If
        End If
    End Sub

    Private Sub 経過表示()
        ' With 経過分母 300 and 経過秒数 75 this is 225, shown as "3分45秒".
        Dim nは残り秒数 As Integer = 経過分母 - 経過秒数

        progressBar経過.Value = 経過秒数
        ' The taskbar expects a fraction from 0 to 1; VB's / divides as Double, so 75 / 300 gives
        ' 0.25.
        TaskBarItemInfo.ProgressValue = 経過秒数 / 経過分母

        textBlock経過.Text = 時間表記(経過秒数)
        textBlock残り.Text = 時間表記(nは残り秒数)
    End Sub

    ''' <summary>
    ''' Shows minutes and seconds only, with zero parts left out: 3725 gives "62分5秒", 120 gives
    ''' "2分", and 0 gives an empty string.
    ''' </summary>
    Private Function 時間表記(秒数 As Integer) As String
        Dim nは分 As Integer = 秒数 \ 60
        Dim nは秒 As Integer = 秒数 Mod 60
        Dim sは時間表記 As String = ""

        If nは分 > 0 Then
            sは時間表記 = nは分 & "分"
        End If

        If nは秒 > 0 Then
            sは時間表記 &= nは秒 & "秒"
        End If

        Return sは時間表記
    End Function

    Private Sub ボタン設定(n As Integer)
        Dim Child
        Dim bButton As Button
        Dim i As Integer

        For Each Child In Grid1.Children
            ' Buttons are found by the "B" name prefix, and the number after it is the preset
            ' index.
            If Mid(Child.Name, 1, 1) = "B" Then
                bButton = Child
                i = Val(Mid(Child.Name, 2))

                If i = n Then
                    bButton.Content = Getボタン表示(i)
                End If
            End If
        Next
    End Sub

    Private Sub ボタン生成()
        Dim n As Integer

        ' The bound is inclusive, so ButtonMax + 1 buttons are made.
        For n = 0 To ButtonMax
            Dim myButton As New System.Windows.Controls.Button()
            ' Handlers recover the index from this name through Val(Mid(Name, 2)).
            myButton.Name = "B" & n
            myButton.Content = Getボタン表示(n)
            myButton.Margin = IxToMargin(n)
            myButton.VerticalAlignment = System.Windows.VerticalAlignment.Top
            myButton.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
            myButton.Width = 74
            myButton.Height = 34
            myButton.Background = New SolidColorBrush(Getボタン色())
            ' PreviewMouseUp also fires for the right button, so B_PreviewMouseUp returns early on
            ' it.
            AddHandler myButton.PreviewMouseRightButtonUp, AddressOf RightButtonUp
            AddHandler myButton.PreviewMouseMove, AddressOf B_PreviewMouseMove
            AddHandler myButton.PreviewMouseUp, AddressOf B_PreviewMouseUp
            AddHandler myButton.PreviewMouseDown, AddressOf B_PreviewMouseDown

            Grid1.Children.Add(myButton)
        Next
    End Sub

    Private Function IxToMargin(ix As Integer) As Thickness
        Dim x = IxToX(ix)
        Dim y = IxToY(ix)
        Return New Thickness(x, y, 0, 0)
    End Function

    Private Function IxToX(ix As Integer) As Integer
        ' Five columns on an 80-pixel pitch with 74-pixel buttons leave a 6-pixel gap; index 7
        ' lands at x 164, y 44.
        Return 4 + (ix Mod 5) * 80
    End Function

    Private Function IxToY(ix As Integer) As Integer
        Return 4 + (ix \ 5) * 40
    End Function

    Private Sub RightButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim nは設定番号 As Integer = Val(Mid(sender.[Name], 2))
        RightButtonUp(nは設定番号)
    End Sub

    Private Sub B_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        押した時のButton内位置 = e.GetPosition(sender)
        押した時のIX = SenderToIx(sender)
    End Sub

    Private Sub B_PreviewMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' A right-click edits the preset (RightButtonUp) and does not start it.
        If e.ChangedButton = MouseButton.Right Then Return
        Dim nは押した時のIX As Integer = SenderToIx(sender)

        Dim mybutton As System.Windows.Controls.Button = sender
        ' The button snaps back to its home slot before the hit test, so a drop back on its own
        ' slot counts as a click.
        mybutton.Margin = IxToMargin(nは押した時のIX)
        Dim Mousepoint As System.Windows.Point = e.GetPosition(Grid1)
        ' -1 means the drop hit no button, and then nothing changes.
        Dim nは離した時のIX As Integer = MousePtoIx(Mousepoint)

        If nは離した時のIX >= 0 Then
            If nは押した時のIX <> nは離した時のIX Then
                Button交換(nは押した時のIX, nは離した時のIX)

            Else
                実行中Ix = nは押した時のIX
                OnClick(nは押した時のIX)
            End If

            ボタン表示Reset()
        End If
    End Sub

    Private Sub Button交換(ix As Integer, newIx As Integer)
        ' Only the preset data is swapped; the buttons stay put, and ボタン表示Reset then relabels
        ' them.
        Dim 元設定 = 設定(ix)
        設定(ix) = 設定(newIx)
        設定(newIx) = 元設定

        ' The running marker and the selected index follow their setting to the new slot, so the
        ' white highlight and the alarm sound stay with the preset that is counting.
        If 実行中Ix = ix Then
            実行中Ix = newIx
        ElseIf 実行中Ix = newIx Then
            実行中Ix = ix
        End If
        If 選択ボタン番号 = ix Then
            選択ボタン番号 = newIx
        ElseIf 選択ボタン番号 = newIx Then
            選択ボタン番号 = ix
        End If
    End Sub

    Private Function SenderToIx(ByVal sender As Object) As Integer
        Return Val(Mid(sender.[Name], 2))
    End Function

    Private Sub B_PreviewMouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs)

        If e.LeftButton = MouseButtonState.Pressed Then
            Dim button As Button = sender

            ' Taking away the press offset keeps the button at the same spot under the cursor
            ' while it moves.
            Dim topLeft As Point = e.GetPosition(Me) - 押した時のButton内位置
            button.Margin = New Thickness(topLeft.X, topLeft.Y, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Margin.Left and Margin.Top can serve as the position because every button is aligned to the
    ''' grid's top left; the first button in Children order whose rect contains the point wins.
    ''' </summary>
    Private Function MousePtoIx(p As System.Windows.Point) As Integer
        Dim myChild
        For Each myChild In Grid1.Children
            If Mid(myChild.Name, 1, 1) = "B" Then

                Dim myButton As System.Windows.Controls.Button = myChild
                Dim myRect As Rect
                myRect.X = myButton.Margin.Left
                myRect.Y = myButton.Margin.Top
                myRect.Width = myButton.Width
                myRect.Height = myButton.Height

                If myRect.Contains(p) Then
                    Return SenderToIx(myButton)
                End If
            End If
        Next

        Return -1
    End Function

    Private Sub ボタン表示Reset()
        Dim myChild
        For Each myChild In Grid1.Children
            If Mid(myChild.Name, 1, 1) = "B" Then
                Dim myButton As System.Windows.Controls.Button = myChild
                Dim nは設定番号 As Integer = Val(Mid(myChild.Name, 2))

                ' The running preset is drawn white and all others in the default translucent
                ' color.
                If nは設定番号 = 実行中Ix Then
                    myButton.Background = New SolidColorBrush(Colors.White)
                Else
                    myButton.Background = New SolidColorBrush(Getボタン色())
                End If
                myButton.Content = Getボタン表示(nは設定番号)
            End If
        Next
    End Sub

    Private Function Getボタン色() As System.Windows.Media.Color

        ' Alpha 127 makes the buttons about half transparent.
        Return System.Windows.Media.Color.FromArgb(127, 219, 238, 234)
    End Function

    ''' <summary>
    ''' Unlike 時間表記, this includes hours; a preset with all parts zero gets an empty label.
    ''' </summary>
    Private Function Getボタン表示(i As Integer) As String
        Dim 設定Data As S設定 = 設定(i)
        Dim n秒数 As Integer = 設定Data.timer秒数
        Dim n分数 As Integer = 設定Data.timer分数
        Dim n時数 As Integer = 設定Data.timer時数
        Dim wkString = ""

        If n時数 > 0 Then
            wkString &= n時数 & "時"
        End If

        If n分数 > 0 Then
            wkString &= n分数 & "分"
        End If

        If n秒数 > 0 Then
            wkString &= n秒数 & "秒"
        End If

        Return wkString

    End Function

    Private Function Getボタン秒数(i As Integer) As Integer

        Dim 設定Data As S設定 = 設定(i)
        Dim n秒数 As Integer = 設定Data.timer秒数
        Dim n分数 As Integer = 設定Data.timer分数
        Dim n時数 As Integer = 設定Data.timer時数

        ' For example, 1 hour 30 minutes 15 seconds gives 5415.
        Return n時数 * 3600 + n分数 * 60 + n秒数
    End Function

    Private Sub OnClick(i As Integer)

        選択ボタン番号 = i

        Dim sは名前 = 設定(i).名前

        ' An unnamed preset uses its duration label as the window title.
        If sは名前 = "" Then
            sは名前 = Getボタン表示(i)
        End If

        Me.Title = sは名前

        Dim n秒数 = Getボタン秒数(i)

        ' A zero-length preset opens the Win60 window instead of starting a countdown.
        If n秒数 = 0 Then
            Open60分()
            Return
        End If

        アラームセット(n秒数)
    End Sub

    Private Sub ボタン色設定(ix As Integer, 色 As Color)
        Dim Bはボタン As Button = Me.FindName("B" & ix)

        ' It does nothing when no element with the generated name is found.
        If Not IsNothing(Bはボタン) Then

            Bはボタン.Background.Opacity = 1
            Bはボタン.Background = New SolidColorBrush(色)
        End If
    End Sub

    Public Sub アラームセット(秒数 As Integer)
        Dim 開始時刻 As DateTime = Now
        Dim 予定時刻 As DateTime = 開始時刻.AddSeconds(秒数)
        ' 時刻表現 leaves out the seconds when they are zero.
        textBlock予定時刻.Text = 時刻表現(予定時刻) & "▼"

        ' Past 600 seconds the start time is shown without seconds.
        If 秒数 > 600 Then
            textBlock開始時刻.Text = "▼" & 開始時刻.ToString("H時m分")
        Else
            textBlock開始時刻.Text = "▼" & 開始時刻.ToString("H時m分s秒")
        End If

        経過分母 = 秒数
        progressBar経過.Maximum = 経過分母
        progressBar経過.Value = 0
        progressBar経過.Visibility = Visibility.Visible
        textBlock予定時刻.Visibility = Visibility.Visible
        textBlock開始時刻.Visibility = Visibility.Visible
        経過秒数 = 0
        経過表示()
        Timer秒.Start()
    End Sub

    Private Function 時刻表現(d As DateTime)
        If d.Second = 0 Then
            Return d.ToString("H時m分")
        Else
            Return d.ToString("H時m分s秒")
        End If
    End Function

    Private Sub RightButtonUp(n As Integer)
        Dim win設定 As Winボタン設定 = New Winボタン設定
        win設定.Owner = Me
        win設定.設定番号 = n
        ' ShowDialog blocks until the dialog closes; only button n's label is refreshed
        ' afterwards.
        win設定.ShowDialog()
        ボタン設定(n)
    End Sub

    Private Sub checkBox最前面_Checked(sender As Object, e As RoutedEventArgs) Handles checkBox最前面.Checked
        Me.Topmost = True
    End Sub

    Private Sub checkBox最前面_Unchecked(sender As Object, e As RoutedEventArgs) Handles checkBox最前面.Unchecked
        Me.Topmost = False
    End Sub

    Private Sub Button_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

    End Sub

    Private Sub Button_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)

    End Sub

    Private Sub Open60分()
        Dim win60分 As New Win60
        win60分.WindowStartupLocation = WindowStartupLocation.Manual
        ' The window opens just above this one, 5 pixels in from its left edge.
        win60分.Top = Top - checkBox最前面.Margin.Bottom
        win60分.Left = Left + 5
        win60分.Owner = Me
        win60分.単位 = "分"
        win60分.用途 = "A"
        win60分.WinMain = Me
        win60分.Show()
    End Sub
End Class
