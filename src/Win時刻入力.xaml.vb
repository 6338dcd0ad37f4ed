' A time-entry dialog: on load it fills the hour box with 0 to 23 and the minute box with 0 to 55
' in steps of 5. Plus and minus buttons step the hour with wraparound, and another button opens a
' Win60 window handed the minute box. OK sets the public OK flag before closing, so the caller can
' tell confirmation from other closes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class Win時刻入力
    Public OK As Boolean = False

    Sub New()
        InitializeComponent()
    End Sub

    Private Sub Win時刻入力_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ComboBox設定()
    End Sub

    Private Sub ComboBox設定()
        With Me.comboBox時
            For i = 0 To 23
                .Items.Add(i)
            Next
        End With
        With Me.comboBox分
            For i = 0 To 55 Step 5
                .Items.Add(i)
            Next
        End With

    End Sub

    Private Sub button分_Click(sender As Object, e As RoutedEventArgs) Handles button分.Click

        Dim win As New Win60
        With win
            .Owner = Me
            .WindowStartupLocation = WindowStartupLocation.Manual
            ' Places the minute picker near this dialog's bottom edge, aligned with the minute
            ' box's left margin.
            .Top = Me.Top + Me.Height - Me.button_OK.Height
            .Left = Me.Left + Me.comboBox分.Margin.Left
            .用途 = "C"c
            .SetComboBox = comboBox分
            .Background = New SolidColorBrush(Color.FromArgb(255, 54, 209, 248))
            .Show()
        End With

    End Sub

    Private Sub button_OK_Click(sender As Object, e As RoutedEventArgs) Handles button_OK.Click
        OK = True
        Me.Close()
    End Sub

    Private Sub button_Plus_Click(sender As Object, e As RoutedEventArgs) Handles button_Plus.Click
        時設定(1)
    End Sub

    Private Sub button_Minus_Click(sender As Object, e As RoutedEventArgs) Handles button_Minus.Click
        時設定(-1)
    End Sub

    Private Sub 時設定(a As Integer)
        Dim i As Integer = Val(comboBox時.Text)
        i += a
        ' Wraps around: 0 with -1 gives -1, then 23, and 23 with +1 gives 24, reset to 0. Val
        ' yields 0 for empty or non-numeric text.
        If i < 0 Then
            i += 24
        End If
        If i > 23 Then
            i = 0
        End If
        comboBox時.Text = i
    End Sub
End Class
