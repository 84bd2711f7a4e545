''' <summary>
''' Holds three strings, each set by the constructor and readable or replaceable afterward through
''' o_n, o_t and o_v; none is checked or converted.
''' </summary>
Public Class itemvalue
    Private m_object_name As String
    Private m_object_type As String
    Private m_object_value As String

    Sub New(ByVal object_name As String, ByVal object_type As String, ByVal object_value As String)
        ' Goes through the property setters, which store each argument unchanged, Nothing
        ' included.
        Me.o_n = object_name
        Me.o_t = object_type
        Me.o_v = object_value
    End Sub

    Public Property o_n As String
        Get
            Return m_object_name
        End Get
        Set(ByVal value As String)
            m_object_name = value
        End Set
    End Property

    Public Property o_t As String
        Get
            Return m_object_type
        End Get
        Set(ByVal value As String)
            m_object_type = value
        End Set
    End Property

    Public Property o_v As String
        Get
            Return m_object_value
        End Get
        Set(ByVal value As String)
            m_object_value = value
        End Set
    End Property
End Class
