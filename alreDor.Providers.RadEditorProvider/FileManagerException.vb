' Serializable exception type whose four constructors each forward their arguments to
' System.Exception.
Imports System.Runtime.Serialization

<Serializable()>
Public Class FileManagerException
    Inherits System.Exception

#Region "Ctors"
    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    ''' <summary>
    ''' Deserialization constructor that lets the runtime rebuild a serialized instance from its
    ''' stored data.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub
#End Region

End Class
