''' <summary>
''' メソッドチェーンを構成するオブジェクトが実装するインターフェイスです。
''' </summary>
Public Interface IQuery(Of T)
    Inherits IQuery

    ''' <summary>
    ''' Typed results: ToList returns many T, ToItem returns one T.
    ''' </summary>
    Function ToList() As IList(Of T)

    Function ToItem() As T
End Interface
