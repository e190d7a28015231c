Namespace My.Resources
    
    '''<summary>
    '''  ローカライズされた文字列などを検索するための、厳密に型指定されたリソース クラスです。
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  このクラスで使用されているキャッシュされた ResourceManager インスタンスを返します。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Taldelia.DCEngine.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  この厳密に型指定されたリソース クラスを使用して、すべての検索リソースに対し、
        '''  現在のスレッドの CurrentUICulture プロパティをオーバーライドします。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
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
        
        '''<summary>
        '''  型 System.String のローカライズされた文字列を検索します。
        '''</summary>
        Friend ReadOnly Property KEY_VIOLATION_EXCEPTION() As String
            Get
                Return ResourceManager.GetString("KEY_VIOLATION_EXCEPTION", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
