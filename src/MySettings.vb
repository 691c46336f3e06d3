' Declares the add-in's settings inside the add-in namespace: user-scoped values that Save persists,
' and the application-scoped address SetServer uses for a machine name starting with "local".
' My.Settings hands out the one shared instance.
Imports System.Configuration

''' <summary>
''' Each property reads and writes the base class's value store by a string key that must equal the
''' property's own name; ApplicationSettingsBase finds settings by property name, so a renamed
''' property with an unchanged key fails on access.
''' </summary>
Friend NotInheritable Class MySettings
    Inherits ApplicationSettingsBase

    ''' <summary>
    ''' Synchronized wraps the instance so access through Default is locked across threads; the cast
    ''' is needed because Synchronized returns the SettingsBase type.
    ''' </summary>
    Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

    <UserScopedSetting(), DefaultSettingValue("")>
    Public Property server As String
        Get
            ' The store returns Object, so each getter converts it back to the declared type.
            Return CType(Me("server"), String)
        End Get
        Set(ByVal value As String)
            Me("server") = value
        End Set
    End Property

    <UserScopedSetting(), DefaultSettingValue("")>
    Public Property api_key As String
        Get
            Return CType(Me("api_key"), String)
        End Get
        Set(ByVal value As String)
            Me("api_key") = value
        End Set
    End Property

    <UserScopedSetting(), DefaultSettingValue("")>
    Public Property eventId As String
        Get
            Return CType(Me("eventId"), String)
        End Get
        Set(ByVal value As String)
            Me("eventId") = value
        End Set
    End Property

    <UserScopedSetting(), DefaultSettingValue("")>
    Public Property machineAlias As String
        Get
            Return CType(Me("machineAlias"), String)
        End Get
        Set(ByVal value As String)
            Me("machineAlias") = value
        End Set
    End Property

    ''' <summary>
    ''' The default is written as text and converted to Guid by the settings infrastructure the
    ''' first time it is read.
    ''' </summary>
    <UserScopedSetting(), DefaultSettingValue("00000000-0000-0000-0000-000000000000")>
    Public Property machineId As Guid
        Get
            Return CType(Me("machineId"), Guid)
        End Get
        Set(ByVal value As Guid)
            Me("machineId") = value
        End Set
    End Property

    ''' <summary>
    ''' With no saved user value, enabled reads True.
    ''' </summary>
    <UserScopedSetting(), DefaultSettingValue("True")>
    Public Property enabled As Boolean
        Get
            Return CType(Me("enabled"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("enabled") = value
        End Set
    End Property

    <UserScopedSetting(), DefaultSettingValue("False")>
    Public Property shareSlides As Boolean
        Get
            Return CType(Me("shareSlides"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("shareSlides") = value
        End Set
    End Property

    ''' <summary>
    ''' Application-scoped, so it has only a getter; its value comes from the application config or
    ''' this default and is not written by Save.
    ''' </summary>
    <ApplicationScopedSetting(), DefaultSettingValue("http://192.168.0.72:3000")>
    Public ReadOnly Property localServer As String
        Get
            Return CType(Me("localServer"), String)
        End Get
    End Property

End Class

Namespace My

    ''' <summary>
    ''' HideModuleName lets callers write My.Settings without naming the module.
    ''' </summary>
    <HideModuleName()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings As MySettings
            Get
                ' Each call returns the same shared instance, so My.Settings and
                ' MySettings.Default change the same object.
                Return MySettings.Default
            End Get
        End Property

    End Module

End Namespace
