''' <summary>
''' 主キーの種類を表します。
''' </summary>
Public Enum KeyTypes
    ''' <summary>
    ''' 主キーが任意の値をとることを表します。
    ''' </summary>
    ''' <remarks>主キーの値は明確に設定する必要があります。</remarks>
    Custom
    ''' <summary>
    ''' 主キーが自動採番されることを表します。
    ''' </summary>
    ''' <remarks>主キープロパティへの値設定はDB側で行われます。</remarks>
    AutoNumber
End Enum
