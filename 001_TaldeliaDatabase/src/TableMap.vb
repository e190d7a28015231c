' Abstract node of a tree that describes the tables in one generated SELECT. Each map gets an
' Index that fixes its "T<n>" alias, and holds column maps and child RelatedTableMaps.
' ToJoinString and ToColumnString walk the tree recursively to build the JOIN clauses and the
' column list. ExecuteMapping walks the same tree to copy a result row, keyed by column alias,
' into the object graph. Index must be assigned before any of these run, because it is the only
' way the alias gets set.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Runtime.CompilerServices

Imports Taldelia.DCEngine

Public MustInherit Class TableMap

    Protected Sub New()

    End Sub

    Public Property Level As Integer

    Private _index As Integer
    Public Property Index As Integer
        Get
            Return Me._index
        End Get
        Friend Set(ByVal value As Integer)
            Me._index = value
            Me._aliasName = "T" & value
        End Set
    End Property

    ''' <summary>
    ''' T0等のエイリアス名を示します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private _aliasName As String
    Public Property AliasName As String
        Get
            Return Me._aliasName
        End Get
        Private Set(ByVal value As String)
            Me._aliasName = value
        End Set
    End Property


    Private _Definition As EntityDefinition
    ''' <summary>
    ''' エンティティの定義を示すオブジェクトを取得、設定します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Definition As EntityDefinition
        Get
            Return Me._Definition
        End Get
        Set(ByVal value As EntityDefinition)
            Me._Definition = value
        End Set
    End Property

    ''' <summary>
    ''' 関連があるエンティティを取得します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private _relations As New List(Of RelatedTableMap)
    Public ReadOnly Property Relations As IList(Of RelatedTableMap)
        Get
            Return Me._relations
        End Get
    End Property

    ''' <summary>
    ''' 列のマッピングを取得します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private _columns As New List(Of ColumnMap)
    Public ReadOnly Property Columns As IList(Of ColumnMap)
        Get
            Return Me._columns
        End Get
    End Property

    ''' <summary>
    ''' For each relation, the ON clause pairs this map's column with the related map's upper
    ''' column, joined by AND. For example, a relation at index 1 with properties A→X and B→Y under
    ''' T0 gives "T0.A = T1.X AND T0.B = T1.Y".
    ''' </summary>
    Protected Function ToJoinString() As String
        Dim sb As New StringBuilder()
        For Each l As RelatedTableMap In Relations
            sb.AppendDelimiter(vbNewLine)

            Dim onsb As New StringBuilder()
            For Each k As RelatedProperty In l.RelatedProperties
                onsb.AppendDelimiter(" AND ")
                onsb.AppendFormat("T{0}.{1}", Me.Index, k.LiteralName)
                onsb.Append(" = ")
                onsb.AppendFormat("T{0}.{1}", l.Index, k.UpperProperty.LiteralName)
            Next

            ' Nullable relations become LEFT JOIN so parent rows with no match are kept; otherwise
            ' INNER JOIN drops them.
            If l.IsNullable Then
                sb.AppendFormat("LEFT JOIN {0} {1} ON {2}", l.Definition.EntityName, l.AliasName, onsb.ToString())
            Else
                sb.AppendFormat("INNER JOIN {0} {1} ON {2}", l.Definition.EntityName, l.AliasName, onsb.ToString())
            End If

            ' A child's joins are appended right after its own join, depth-first, so each alias is
            ' introduced before a deeper ON clause refers to it.
            If Not l.Relations.Any() Then Continue For
            sb.AppendDelimiter(vbNewLine)
            sb.Append(l.ToJoinString())
        Next
        Return sb.ToString()
    End Function
    Protected Function ToColumnString() As String
        Dim sb As New StringBuilder()
        ' Own non-related columns come first, then each relation's columns in order.
        For Each l As ColumnMap In Me.Columns.Where(Function(el) Not el.IsRelated)
            sb.AppendDelimiter(", ")
            sb.Append(l.ToColumnString())
        Next

        For Each l As RelatedTableMap In Me.Relations
            Dim rc As String = l.ToColumnString()
            ' A relation with no columns returns an empty string and is skipped, so no empty ", "
            ' segment appears.
            If String.IsNullOrEmpty(rc) Then Continue For
            sb.AppendDelimiter(", ")
            sb.Append(rc)
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' オブジェクトのマッピングを行います。
    ''' </summary>
    ''' <param name="instance">マッピング元となるオブジェクトの型を指定します。</param>
    ''' <param name="row">マッピングの情報を指定します。</param>
    ''' <remarks></remarks>
    Friend Sub ExecuteMapping(ByVal instance As Object, ByVal row As Dictionary(Of String, Object))
        For Each l As ColumnMap In Me.Columns.Where(Function(el) Not el.IsRelated).AsParallel()
            ' The row is keyed by the column's alias; an alias missing from the dictionary makes
            ' the indexer throw KeyNotFoundException.
            Dim v As Object = row(l.AliasName)
            l.LiteralProperty.SetLiteralValue(instance, v)
        Next

        ' Base relations write their columns into the same instance as this map.
        For Each l In Me.Relations.Where(Function(el) el.RelationType = RelationTypes.Base)
            l.ExecuteMapping(instance, row)
        Next

        ' Upper relations map into the object that GetInstance returns from the instance. When
        ' that is Nothing, the related columns are left unmapped.
        For Each l In Me.Relations.Where(Function(el) el.RelationType = RelationTypes.Upper)
            Dim val As Object = l.GetInstance(instance)
            If val Is Nothing Then Continue For
            l.ExecuteMapping(val, row)
        Next

    End Sub

    ''' <summary>
    ''' ルートのテーブルマップであるか否かの情報を取得します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property IsRoot As Boolean
        Get
            ' The base answer is False; a derived map may override it.
            Return False
        End Get
    End Property
End Class
