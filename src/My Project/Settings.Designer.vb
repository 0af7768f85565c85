Namespace My

  Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
      Get
        Return defaultInstance
      End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
    Public Property DkmIN_ImportPathPrevious() As String
      Get
        Return CType(Me("DkmIN_ImportPathPrevious"), String)
      End Get
      Set(ByVal value As String)
        Me("DkmIN_ImportPathPrevious") = value
      End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
    Public Property DkmIN_TemplateFileName_FullNameExt() As String
      Get
        Return CType(Me("DkmIN_TemplateFileName_FullNameExt"), String)
      End Get
      Set(ByVal value As String)
        Me("DkmIN_TemplateFileName_FullNameExt") = value
      End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("DkmVorlage.dwg")>
    Public ReadOnly Property DkmIN_TemplateFileName_NameExt() As String
      Get
        Return CType(Me("DkmIN_TemplateFileName_NameExt"), String)
      End Get
    End Property
  End Class

  <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
  Friend Module MySettingsProperty
    Friend ReadOnly Property Settings() As Global.TORTERIO.CalsaTro.My.MySettings
      Get
        Return Global.TORTERIO.CalsaTro.My.MySettings.Default
      End Get
    End Property
  End Module

End Namespace
