''' <summary>
''' An exception with either no arguments or a message and inner exception; the Serializable
''' attribute and the protected constructor let instances be serialized and rebuilt.
''' </summary>
<Serializable()> _
Public Class ComRegistrationException
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
