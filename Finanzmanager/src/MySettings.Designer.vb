Option Strict On
Option Explicit On


Namespace My
    
    ' The settings of My.MySettings (My/Settings.Designer.vb declares the class, its instance and Default).
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property XMLPath() As String
            Get
                Return CType(Me("XMLPath"),String)
            End Get
            Set
                Me("XMLPath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LogFile() As String
            Get
                Return CType(Me("LogFile"),String)
            End Get
            Set
                Me("LogFile") = value
            End Set
        End Property
    End Class
End Namespace
