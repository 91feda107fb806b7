Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Xunit

''' <summary>
''' These tests check that the exception keeps its message and inner exception through binary
''' serialization.
''' </summary>
Public Class FileManagerExceptionTests
    <Fact>
    Public Sub SurvivesARoundTripWithMessageAndInnerException()
        Dim buffer As New MemoryStream()
        Try
            Throw New alreDor.Providers.RadEditorProvider.FileManagerException("upload failed", New IOException("disk full"))
        Catch ex As alreDor.Providers.RadEditorProvider.FileManagerException
            ' Serializing the caught exception writes its whole state into the buffer.
            Call New BinaryFormatter().Serialize(buffer, ex)
        End Try
        buffer.Position = 0
        ' Rewinding the buffer first lets deserialization rebuild a new instance from the start.
        Dim copy As Exception = CType(New BinaryFormatter().Deserialize(buffer), Exception)
        Assert.IsType(Of alreDor.Providers.RadEditorProvider.FileManagerException)(copy)
        Assert.Equal("upload failed", copy.Message)
        Assert.Equal("disk full", copy.InnerException.Message)
    End Sub
End Class
