Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' Base class to want to Serializable object.
''' </summary>
''' <typeparam name="T">Type want to Serializable object.</typeparam>
''' <remarks></remarks>
Public MustInherit Class Serializer(Of T)

    ''' <summary>
    ''' Serialize Me
    ''' </summary>
    ''' <param name="path">Save file path</param>
    ''' <remarks></remarks>
    Public Sub Serialize(ByVal path As String)

        ' Uses the runtime type, so members of the derived class are written, not only those
        ' declared on Serializer(Of T).
        Dim xmlSerializer As XmlSerializer = New XmlSerializer(Me.GetType())

        Dim fs As FileStream = Nothing
        Try
            fs = New FileStream(path, FileMode.Create)

            Using sw As StreamWriter = New StreamWriter(fs)
                ' The writer now owns the stream. Clearing fs stops Finally from disposing it
                ' again; Finally disposes it only if the writer was never created.
                fs = Nothing
                xmlSerializer.Serialize(sw, Me)
            End Using
        Finally
            If fs IsNot Nothing Then
                fs.Dispose()
            End If
        End Try

    End Sub

End Class
