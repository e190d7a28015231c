''' <summary>
''' エンティティリレーションの種類を表します。
''' </summary>
Public Enum RelationTypes
    ''' <summary>
    ''' 継承関係を表します。
    ''' </summary>
    Base
    ''' <summary>
    ''' 所有関係を表します。
    ''' </summary>
    Upper
End Enum
