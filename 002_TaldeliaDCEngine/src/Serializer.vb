' Shared helper that reads an XML file into an instance of T with XmlSerializer, reading through
' an XmlReader that prohibits DTDs and uses no resolver.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Serializer Utility class.
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class Serializer

    Private Sub New()

    End Sub

    Public Shared Function Deserialize(Of T)(ByVal path As String) As T

        Dim xmlSerializer As XmlSerializer = New XmlSerializer(GetType(T))

        Dim fs As FileStream = Nothing
        Try
            fs = New FileStream(path, FileMode.Open)

            Using sr As StreamReader = New StreamReader(fs)
                ' Once the StreamReader owns the stream, fs is cleared so that Finally disposes it
                ' only when the reader was never built.
                fs = Nothing
                Dim settings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing}
                Using reader As XmlReader = XmlReader.Create(sr, settings)
                    Return DirectCast(xmlSerializer.Deserialize(reader), T)
                End Using
            End Using
        Finally
            If fs IsNot Nothing Then
                fs.Dispose()
            End If
        End Try

    End Function

End Class
