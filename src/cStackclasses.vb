''' <summary>
''' Two name/value holders: cNewValues pairs a variable name with a new value, and CAttribute pairs
''' an attribute name with its value. Each property only reads or writes its private backing field,
''' with no checks or conversion.
''' </summary>
Class cNewValues
    Private _VarName As String
    Public Property VarName() As String
        Get
            Return _VarName
        End Get
        Set(ByVal value As String)
            _VarName = value
        End Set
    End Property
    ''' <summary>
    ''' Has no initializer, so NewValue returns Nothing until it is assigned.
    ''' </summary>
    Private _NewValue As String
    Public Property NewValue() As String
        Get
            Return _NewValue
        End Get
        Set(ByVal value As String)
            _NewValue = value
        End Set
    End Property
End Class
''' <summary>
''' An attribute name and its value.
''' </summary>
Friend Class CAttribute
    Private _AttributeName As String
    Public Property AttributeName() As String
        Get
            Return _AttributeName
        End Get
        Set(ByVal value As String)
            _AttributeName = value
        End Set
    End Property
    Private _AttributeValue As String
    Public Property AttributeValue() As String
        Get
            Return _AttributeValue
        End Get
        Set(ByVal value As String)
            _AttributeValue = value
        End Set
    End Property
End Class
