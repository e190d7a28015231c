''' <summary>
''' Members keep their implicit values 0, 1 and 2, so reordering them changes their numeric
''' values.
''' </summary>
Public Enum DirtyTypes
    ''' <summary>
    ''' 未登録のオブジェクト
    ''' </summary>
    ''' <remarks></remarks>
    Add

    ''' <summary>
    ''' 更新対象のオブジェクト
    ''' </summary>
    ''' <remarks></remarks>
    Update

    ''' <summary>
    ''' 削除対象のオブジェクト
    ''' </summary>
    ''' <remarks></remarks>
    Delete
End Enum
