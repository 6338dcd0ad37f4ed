Imports System.Windows

Public Class Winボタン設定
    ''' <summary>
    ''' The preset's index, 0 to ButtonMax, set by the caller before ShowDialog.
    ''' </summary>
    Public 設定番号 As Integer

    Sub New()
        InitializeComponent()
    End Sub

    Private Sub Winボタン設定_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Sound files are names inside the sound folder, which 鳴らす plays from.
        If System.IO.Directory.Exists(GetSoundFolder()) Then
            For Each f In System.IO.Directory.GetFiles(GetSoundFolder())
                comboBox音.Items.Add(System.IO.Path.GetFileName(f))
            Next
        End If
        With 設定(設定番号)
            textBox時.Text = .timer時数
            textBox分.Text = .timer分数
            textBox秒.Text = .timer秒数
            comboBox音.Text = .音file
            textBox名前.Text = .名前
        End With
    End Sub

    Private Sub button_OK_Click(sender As Object, e As RoutedEventArgs) Handles button_OK.Click
        With 設定(設定番号)
            ' Val gives 0 for an empty or non-numeric field, as Read設定 does.
            .timer時数 = Val(textBox時.Text)
            .timer分数 = Val(textBox分.Text)
            .timer秒数 = Val(textBox秒.Text)
            .音file = comboBox音.Text
            .名前 = textBox名前.Text
        End With
        Write設定()
        Me.Close()
    End Sub
End Class
