' Turns an entity type and a query into a tree of table maps. Each table gets one column map per
' literal property. A table whose definition is not a root then gets a Base relation to its base
' entity type. Unless its level equals the query's CascadeLevel, it also gets one Upper relation
' per owner property, built one level deeper. Index and Query are instance state that Create
' resets and the recursion shares, so one factory should not serve two Create calls at once.
Imports System.Linq
Imports Taldelia.DCEngine

Friend Class TableMapFactory

    Public Sub New()
        Index = 0
    End Sub

    Private Property Index() As Integer
    Private Property Query() As IQuery

    Private ReadOnly Property CanLeftJoin() As Boolean
        Get
            Return Query.CanLeftJoin
        End Get
    End Property

    Private ReadOnly Property CascadeLevel() As Integer
        Get
            Return Query.CascadeLevel
        End Get
    End Property

    Public Function Create(ByVal root As Type, ByVal query As IQuery) As RootTableMap
        Me.Query = query
        ' Numbering restarts on each call, so the root always gets index 0.
        Index = 0
        Return Create(Of RootTableMap)(
            Function() New RootTableMap With {
                       .Query = Me.Query
                   },
            root, 0, False)
    End Function

    Private Function Create(Of T As TableMap)(
                                      ByVal activator As Func(Of T),
                                      ByVal current As Type,
                                      ByVal lv As Integer,
                                      ByVal isNullable As Boolean
                                      ) As T
        Dim CurrentTable = DirectCast(activator.Invoke(), TableMap)
        CurrentTable.Level = lv
        ' Index is read before it is increased and before any recursion, giving depth-first
        ' pre-order numbering. The root gets 0, its base table 1, that base's own base 2, and only
        ' then the root's first owner.
        CurrentTable.Index = Index
        CurrentTable.Definition = current.ToEntityDefinition
        '主キーの数は任意
        Dim i = 0
        For Each item In CurrentTable.Definition.LiteralProperties
            Dim Column = New ColumnMap(CurrentTable, i, item)
            ' Key columns are marked as related on every table except the root map. Root columns
            ' and non-key columns never are.
            If Not CurrentTable.IsRoot AndAlso item.IsKey Then
                Column.IsRelated = True
            Else
                'ユーザーによるインデックスに任せるべき
                Column.IsRelated = False
            End If
            CurrentTable.Columns.Add(Column)
            i += 1
        Next
        Index += 1
        If Not CurrentTable.Definition.IsRoot Then
            '主キーを基底型プロパティへの関連として追加
            '例：継承関係　該当テーブルの主キー（継承する場合、継承元と同じ）
            '例：所有関係　上位テーブルの外部キー
            Dim Relation = Create(Of RelatedTableMap)(
                    Function()
                        Return New RelatedTableMap With {
                                   .RelationType = RelationTypes.Base,
                                   .IsNullable = isNullable
                                   }
                    End Function,
                    CurrentTable.Definition.BaseEntityType,
                    lv, isNullable
                    )
            For Each item In CurrentTable.Definition.KeyProperties
                Relation.RelatedProperties.Add(RelatedProperty.Create(item, item))
            Next
            CurrentTable.Relations.Add(Relation)
        End If
        ' This check comes after the base relation, so base tables are still built at the limit
        ' level. With CascadeLevel 1, the root (level 0) gets level-1 owners, and those get no
        ' owners of their own.
        If CurrentTable.Level = CascadeLevel Then
            Return DirectCast(CurrentTable, T)
        End If
        '所有型プロパティを関連として追加
        '例：所有関係　該当テーブルの主キー（Itemクラスとして表現されている）
        For Each item In CurrentTable.Definition.UpperProperties
            ' A nullable owner is joined only when the query allows left joins. Owners listed in
            ' IgnoreJoins are never joined.
            If Not CanLeftJoin AndAlso item.IsNullable Then
                Continue For
            ElseIf Query.IgnoreJoins.Contains(item) Then
                Continue For
            End If
            ' A nullable owner passes its nullable flag down to the tables nested beneath it,
            ' not to its sibling owners.
            Dim relationIsNullable = isNullable
            If item.IsNullable Then
                relationIsNullable = True
            End If
            ' For example, with a non-nullable root, a nullable owner A and everything beneath A
            ' are built with IsNullable True, while a non-nullable sibling B stays False.
            Dim Relation = Create(Of RelatedTableMap)(
                    Function()
                        Return New RelatedTableMap With {
                                   .RelationType = RelationTypes.Upper,
                                   .IsNullable = relationIsNullable
                                   }
                    End Function,
                    item.PropertyType,
                    lv + 1, relationIsNullable
                    )
            ' Unlike a Base relation, an Upper relation takes the owner property's literal
            ' properties directly as its related properties.
            For Each sub_item In item.ToLiteralProperties
                Relation.RelatedProperties.Add(sub_item)
            Next
            CurrentTable.Relations.Add(Relation)
        Next
        Return DirectCast(CurrentTable, T)
    End Function

End Class
