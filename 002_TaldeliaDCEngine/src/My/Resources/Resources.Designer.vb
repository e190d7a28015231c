Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Taldelia.DCEngine.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  型 System.String のローカライズされた文字列を検索します。
        '''</summary>
        Friend ReadOnly Property ALREADY_ARCHIVE_REGISTED_EXCEPTION() As String
            Get
                Return ResourceManager.GetString("ALREADY_ARCHIVE_REGISTED_EXCEPTION", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  型 System.String のローカライズされた文字列を検索します。
        '''</summary>
        Friend ReadOnly Property KEY_CONSTRAINT_CONFIG_FILE() As String
            Get
                Return ResourceManager.GetString("KEY_CONSTRAINT_CONFIG_FILE", resourceCulture)
            End Get
        End Property

        '<summary>
        '  Looks up a localized string similar to キーアーカイブにすでにキーが登録されています。キーは一意である必要があります。キー：{0}.
        '</summary>
        Friend ReadOnly Property KEY_VIOLATION_EXCEPTION() As String
            Get
                Return ResourceManager.GetString("KEY_VIOLATION_EXCEPTION", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
