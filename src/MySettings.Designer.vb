Namespace My

    Partial Friend NotInheritable Class MySettings

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property 最前面() As Boolean
            Get
                Return CType(Me("最前面"),Boolean)
            End Get
            Set
                Me("最前面") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property 分選択画面isOpen() As Boolean
            Get
                Return CType(Me("分選択画面isOpen"),Boolean)
            End Get
            Set
                Me("分選択画面isOpen") = value
            End Set
        End Property
    End Class
End Namespace
