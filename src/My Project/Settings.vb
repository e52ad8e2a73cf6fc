Namespace My

    ''' <summary>
    ''' The user's settings, kept between runs by the standard settings provider.
    ''' </summary>
    Friend NotInheritable Class MySettings
        Inherits System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' One shared instance, wrapped by ApplicationSettingsBase.Synchronized so that reads and
        ''' writes from several threads are serialized; every My.Settings access goes to it.
        ''' </summary>
        Public Shared ReadOnly [Default] As MySettings = CType(Synchronized(New MySettings), MySettings)

        ''' <summary>
        ''' The favourites, kept as XML; Nothing until first saved.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.SettingsSerializeAs(System.Configuration.SettingsSerializeAs.Xml)>
        Public Property Bookmarks() As Global.ZentaLio.Bookmarks
            Get
                ' The base indexer loads the stored values through the provider on first access,
                ' then serves them from memory.
                Return CType(Me("Bookmarks"), Global.ZentaLio.Bookmarks)
            End Get
            Set(ByVal value As Global.ZentaLio.Bookmarks)
                ' Only the in-memory value changes; it is written when Save is called, and Reload
                ' drops it if it was not saved.
                Me("Bookmarks") = value
            End Set
        End Property

        ''' <summary>
        ''' Until a value is stored, the provider converts this default, so the property reads as an
        ''' empty string rather than Nothing.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
        Public Property LastUsedQuery() As String
            Get
                Return CType(Me("LastUsedQuery"), String)
            End Get
            Set(ByVal value As String)
                Me("LastUsedQuery") = value
            End Set
        End Property

        ''' <summary>
        ''' The default text is converted to Boolean, so on a first run this reads False.
        ''' </summary>
        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("False")>
        Public Property AutoPlay() As Boolean
            Get
                Return CType(Me("AutoPlay"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("AutoPlay") = value
            End Set
        End Property

        <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("False")>
        Public Property RandomPlay() As Boolean
            Get
                Return CType(Me("RandomPlay"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("RandomPlay") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' My.Settings resolves to this property, so every caller shares the one Default instance.
    ''' </summary>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
