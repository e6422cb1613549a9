''' <summary>
''' Defines a data contract with one Boolean and one String; each value is exposed through a
''' property over a private backing field, and the property carries the DataMember attribute, so the
''' property is what gets serialized.
''' </summary>
<System.Runtime.Serialization.DataContractAttribute()> _
Public Class CompositeType

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property BoolValue() As Boolean
        Get
            Return _BoolValue
        End Get
        Set(ByVal value As Boolean)
            _BoolValue = value
        End Set
    End Property
    Private _BoolValue As Boolean

    <System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property StringValue() As String
        Get
            Return _StringValue
        End Get
        Set(ByVal value As String)
            _StringValue = value
        End Set
    End Property
    Private _StringValue As String
End Class
