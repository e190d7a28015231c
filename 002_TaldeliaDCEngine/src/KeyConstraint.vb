''' <summary>
''' Holds the regular-expression patterns for recognising ID and sequence key property names and
''' N-relation class names, loaded once per process. Instance builds the defaults, then either
''' replaces them with a config file beside the application or writes the defaults out to create
''' that file.
''' </summary>
<Serializable()>
Public Class KeyConstraint
    Inherits Serializer(Of KeyConstraint)

    Private Shared _instance As KeyConstraint

    Public Shared Function Instance() As KeyConstraint
        If _instance Is Nothing Then

            _instance = New KeyConstraint
            Dim sysPath = System.AppDomain.CurrentDomain.BaseDirectory
            Dim configFileName = IO.Path.Combine(sysPath, My.Resources.KEY_CONSTRAINT_CONFIG_FILE)
            ' An existing file replaces every default; a missing one is created from the defaults
            ' so it can be edited for later runs.
            If IO.File.Exists(configFileName) Then
                _instance = Serializer.Deserialize(Of KeyConstraint)(configFileName)
            Else
                _instance.Serialize(configFileName)
            End If
        End If
        Return _instance
    End Function

    ''' <summary>
    ''' Defaults: names ending in ID, Seq or SID count as keys, with the prefix captured in group
    ''' myclass.
    ''' </summary>
    Public Sub New()
        IdPropertyPattern = "^(?<myclass>.*)ID$"
        SeqPropertyPattern = "^(?<myclass>.*)(Seq|SID)$"
        NRelationClassPattern = "^(?<parent1>.+)(Combination|Inner|N)(?<parent2>.+)$"
    End Sub

    Public Property IdPropertyPattern As String
    Public Property SeqPropertyPattern As String
    ''' <summary>
    ''' With both patterns set, yields their alternation, e.g.
    ''' "(^(?&lt;myclass&gt;.*)ID$|^(?&lt;myclass&gt;.*)(Seq|SID)$)"; with neither set, returns
    ''' SeqPropertyPattern as is.
    ''' </summary>
    Public ReadOnly Property KeyPattern As String
        Get
            If Not String.IsNullOrEmpty(IdPropertyPattern) AndAlso Not String.IsNullOrEmpty(SeqPropertyPattern) Then
                Return String.Format("({0}|{1})", IdPropertyPattern, SeqPropertyPattern)
            ElseIf Not String.IsNullOrEmpty(IdPropertyPattern) Then
                Return IdPropertyPattern
            Else
                Return SeqPropertyPattern
            End If
        End Get
    End Property
    Public Property NRelationClassPattern As String
End Class
