' Keeps a field's name and its value as text together with the Type that value should be read as.
Namespace EntityObjects

	''' <summary>
	''' A Structure, so assigning or passing it copies all three members, and changing a copy leaves
	''' the original unchanged.
	''' </summary>
	Public Structure FieldValue
        Private _fieldName As String
        Private _fieldValue As String
        Private _fieldType As Type

        Public Property FieldName() As String
            Get
                FieldName = _fieldName
            End Get
            Set(ByVal value As String)
                _fieldName = value
            End Set
        End Property
        Public Property Value() As String
            Get
                Value = _fieldValue
            End Get
            Set(ByVal value As String)
                ' Here value names the setter parameter, not the Value property, since VB names
                ' are case-insensitive and the parameter is in scope.
                _fieldValue = value
            End Set
        End Property
        Public Property FieldType() As Type
            Get
                FieldType = _fieldType
            End Get
            Set(ByVal value As Type)
                _fieldType = value
            End Set
        End Property

    End Structure
End Namespace
