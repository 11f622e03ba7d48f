' Gives model classes value equality by comparing their Base64 serialized forms, so two objects
' match when their serialized state matches.
Namespace GalvaRa
''' <summary>
''' Abstract class for Model classes.
''' Base-line serialization and derived equality methods
''' </summary>
<Serializable()>
Public MustInherit Class BaseModel

    Public Overrides Function Equals(obj As Object) As Boolean
        ' The exact runtime types must match, so a subclass instance never equals an instance of
        ' its base type.
        If obj Is Nothing OrElse Not Me.GetType Is obj.GetType Then Return False

        Return Common.SerializeToBase64(Me) = Common.SerializeToBase64(obj)
    End Function

    Public Shared Operator =(ByVal x As BaseModel, ByVal y As BaseModel)
        ' Unlike Equals, the operators skip the type and Nothing checks and compare only the
        ' serialized text.
        Return Common.SerializeToBase64(x) = Common.SerializeToBase64(y)
    End Operator

    Public Shared Operator <>(ByVal x As BaseModel, ByVal y As BaseModel)
        Return Common.SerializeToBase64(x) <> Common.SerializeToBase64(y)
    End Operator

    Public Function Serialize() As String
        Return Common.SerializeToBase64(Me)
    End Function

End Class
End Namespace
