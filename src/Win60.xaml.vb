Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class Win60
    ''' <summary>
    ''' Appended to each button's caption after the minute number; left empty, captions are bare
    ''' numbers.
    ''' </summary>
    Public 単位 As String = ""
    ''' <summary>
    ''' "ア": a minute starts WinMain's countdown with the chosen hours; "C": the minute goes into
    ''' SetComboBox and the picker closes.
    ''' </summary>
    Public 用途 As Char
    ''' <summary>
    ''' Late-bound, so in "ア" mode it must have a WhenClickFromWin60 method taking hours then
    ''' minutes, or the click fails at run time.
    ''' </summary>
    Public WinMain As Object
    Public SetComboBox As ComboBox

    Sub New()
        InitializeComponent()
    End Sub

    Private Sub Win60_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Only the "ア" mode fills and shows the 0–23 hour list; otherwise it is left untouched.
        If 用途 = "ア"c Then
            For i = 0 To 23
                comboBox時.Items.Add(i)
            Next
            comboBox時.Text = "0"
            comboBox時.Visibility = Visibility.Visible
            label時.Visibility = Visibility.Visible
        End If
        ボタン生成()
    End Sub

    Private Sub ボタン生成()
        For n As Integer = 0 To 59
            Dim b = New Button
            ' The "B" prefix is what B_Click strips to get the minute and what ReSetボタン背景 uses to
            ' find these buttons.
            b.Name = "B" & n
            b.Content = n & 単位
            ' Ten columns 38 apart and six rows 24 apart below the hour list.
            b.Margin = New Thickness(4 + (n Mod 10) * 38, 30 + (n \ 10) * 24, 0, 0)
            b.VerticalAlignment = VerticalAlignment.Top
            b.HorizontalAlignment = HorizontalAlignment.Left
            b.Width = 36
            b.Height = 22
            b.Background = New SolidColorBrush(Getボタン色())
            AddHandler b.Click, AddressOf B_Click
            Grid1.Children.Add(b)
        Next
    End Sub

    Private Sub B_Click(sender As Object, e As RoutedEventArgs)
        ' Dropping the first character recovers the minute, e.g. "B37" gives 37.
        Dim 分 As Integer = Val(Mid(sender.Name, 2))
        Select Case 用途
            Case "ア"c
                ' Clearing every button first leaves only the latest pick highlighted.
                ReSetボタン背景()
                sender.Background = New SolidColorBrush(Color.FromRgb(255, 255, 200)) '▲黄色
                ' An empty or non-numeric hour text gives 0 through Val.
                WinMain.WhenClickFromWin60(CInt(Val(comboBox時.Text)), 分)
            Case "C"c
                SetComboBox.Text = 分
                Me.Close()
        End Select
    End Sub

    Public Sub ReSetボタン背景()
        For Each child In Grid1.Children
            If Mid(child.Name, 1, 1) = "B" Then
                CType(child, Button).Background = New SolidColorBrush(Getボタン色())
            End If
        Next
    End Sub

    Private Function Getボタン色() As Color
        Return Color.FromArgb(127, 219, 238, 234) '薄水色
    End Function
End Class
