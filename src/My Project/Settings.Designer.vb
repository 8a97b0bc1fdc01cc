Namespace My

  ' Fenstergröße und -position von FormMain (Benutzereinstellungen, 0 = nicht gespeichert).
  <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
  Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

    Private Shared addedHandler As Boolean

    Private Shared ReadOnly addedHandlerLockObject As New Object

    Private Shared Sub AutoSaveSettings(sender As Global.System.Object, e As Global.System.EventArgs)
      If My.Application.SaveMySettingsOnExit Then
        My.Settings.Save()
      End If
    End Sub

    Public Shared ReadOnly Property [Default]() As MySettings
      Get
        If Not addedHandler Then
          SyncLock addedHandlerLockObject
            If Not addedHandler Then
              AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
              addedHandler = True
            End If
          End SyncLock
        End If
        Return defaultInstance
      End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(),
     Global.System.Configuration.DefaultSettingValueAttribute("0")>
    Public Property FormMainHeight() As Integer
      Get
        Return CType(Me("FormMainHeight"), Integer)
      End Get
      Set
        Me("FormMainHeight") = Value
      End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(),
     Global.System.Configuration.DefaultSettingValueAttribute("0")>
    Public Property FormMainWidth() As Integer
      Get
        Return CType(Me("FormMainWidth"), Integer)
      End Get
      Set
        Me("FormMainWidth") = Value
      End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(),
     Global.System.Configuration.DefaultSettingValueAttribute("0")>
    Public Property FormMainLeft() As Integer
      Get
        Return CType(Me("FormMainLeft"), Integer)
      End Get
      Set
        Me("FormMainLeft") = Value
      End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(),
     Global.System.Configuration.DefaultSettingValueAttribute("0")>
    Public Property FormMainTop() As Integer
      Get
        Return CType(Me("FormMainTop"), Integer)
      End Get
      Set
        Me("FormMainTop") = Value
      End Set
    End Property

  End Class

  <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
  Friend Module MySettingsProperty

    Friend ReadOnly Property Settings() As Global.PcdProbeList.My.MySettings
      Get
        Return Global.PcdProbeList.My.MySettings.Default
      End Get
    End Property

  End Module

End Namespace
