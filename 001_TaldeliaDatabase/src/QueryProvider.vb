' Executes a query by mapping its root type to a table map, running the select command built by
' the Loader and turning each row into an entity. Afterwards, it gives every loaded entity a new
' loadable list for each of its lower properties. The connection is used as it is, so opening it
' is left to the caller.
Imports Taldelia.DCEngine

Public Class QueryProvider

    Public Sub New(ByVal owner As Loader)
        Me.Loader = owner
    End Sub

    Public Property Loader As Loader
        Get
            Return _loader
        End Get
        Friend Set(ByVal value As Loader)
            _loader = value
        End Set
    End Property
    Private _loader As Loader
    Protected Overridable Function CreateListInstance(ByVal listType As Type) As IList
        Dim lt = listType.ToListGenericType()
        Dim l = Activator.CreateInstance(lt)
        Return CType(l, IList)
    End Function

    Public Function Execute(ByVal query As IQuery) As IList
        If query Is Nothing Then Throw New ArgumentNullException("query")
        Dim l As IList
        Dim rt = query.RootType
        Dim tfact As New TableMapFactory
        Dim tmap = tfact.Create(rt, query)
        ' Subclasses can supply the target list here. The default builds a new generic list for
        ' the root type.
        l = CreateListInstance(rt)
        Using cmd = Loader.BuildSelectCommand(tmap)
            Using r = cmd.WriteLog().ExecuteReader()
                While r.Read
                    Dim instance = tmap.ToEntity(r)
                    l.Add(instance)
                End While
            End Using
        End Using
        For Each FetchPropInfo In rt.ToEntityDefinition.LowerProperties
            For Each instance In l
                Dim fetchList = LoadableListActivator.Activate(instance, FetchPropInfo, Loader)
                FetchPropInfo.SetValue(instance, fetchList, Nothing)
            Next
        Next
        Return l
    End Function

End Class
