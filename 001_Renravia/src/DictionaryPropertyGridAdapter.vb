''' <summary>
''' Shows a Dictionary(Of String, String) in a PropertyGrid, one editable String property per key.
''' Values are read from and written to that same dictionary, which GetPropertyOwner returns.
''' </summary>
Public Class DictionaryPropertyGridAdapter
    Implements ComponentModel.ICustomTypeDescriptor

    ''' <summary>
    ''' The dictionary is stored by reference, so an edit made in the grid lands in the caller's own
    ''' dictionary, and keys the caller adds or removes change what the next GetProperties call
    ''' returns.
    ''' </summary>
    Private pDiccionario As Dictionary(Of String, String)

    Public Sub New(ByVal aDiccionario As Dictionary(Of String, String))
        pDiccionario = aDiccionario
    End Sub

    Public Function GetPropertyOwner(ByVal pd As ComponentModel.PropertyDescriptor) As Object Implements ComponentModel.ICustomTypeDescriptor.GetPropertyOwner
        Return pDiccionario
    End Function

    ''' <summary>
    ''' The attributes filter is ignored, and every key becomes one descriptor in the dictionary's
    ''' enumeration order. Each descriptor keeps its key, so that key must stay in the dictionary
    ''' while the grid shows it.
    ''' </summary>
    Public Function GetProperties(ByVal attributes() As Attribute) As ComponentModel.PropertyDescriptorCollection Implements ComponentModel.ICustomTypeDescriptor.GetProperties
        Dim vPropiedades As New List(Of ComponentModel.PropertyDescriptor)
        For Each vClave As String In pDiccionario.Keys
            vPropiedades.Add(New DictionaryPropertyDescriptor(pDiccionario, vClave))
        Next
        Return New ComponentModel.PropertyDescriptorCollection(vPropiedades.ToArray())
    End Function

    Public Function GetProperties() As ComponentModel.PropertyDescriptorCollection Implements ComponentModel.ICustomTypeDescriptor.GetProperties
        ' Goes through the same path as the filtered overload, with no filter.
        Return GetProperties(Nothing)
    End Function

    Public Function GetAttributes() As ComponentModel.AttributeCollection Implements ComponentModel.ICustomTypeDescriptor.GetAttributes
        ' Passing True makes TypeDescriptor read this class's own metadata instead of calling back
        ' into this ICustomTypeDescriptor, which would recurse; the other members below use it for
        ' the same reason.
        Return ComponentModel.TypeDescriptor.GetAttributes(Me, True)
    End Function

    Public Function GetClassName() As String Implements ComponentModel.ICustomTypeDescriptor.GetClassName
        Return ComponentModel.TypeDescriptor.GetClassName(Me, True)
    End Function

    Public Function GetComponentName() As String Implements ComponentModel.ICustomTypeDescriptor.GetComponentName
        Return ComponentModel.TypeDescriptor.GetComponentName(Me, True)
    End Function

    Public Function GetConverter() As ComponentModel.TypeConverter Implements ComponentModel.ICustomTypeDescriptor.GetConverter
        Return ComponentModel.TypeDescriptor.GetConverter(Me, True)
    End Function

    Public Function GetDefaultEvent() As ComponentModel.EventDescriptor Implements ComponentModel.ICustomTypeDescriptor.GetDefaultEvent
        Return ComponentModel.TypeDescriptor.GetDefaultEvent(Me, True)
    End Function

    Public Function GetDefaultProperty() As ComponentModel.PropertyDescriptor Implements ComponentModel.ICustomTypeDescriptor.GetDefaultProperty
        ' No key is marked as the default property.
        Return Nothing
    End Function

    Public Function GetEditor(ByVal editorBaseType As Type) As Object Implements ComponentModel.ICustomTypeDescriptor.GetEditor
        Return ComponentModel.TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Public Function GetEvents() As ComponentModel.EventDescriptorCollection Implements ComponentModel.ICustomTypeDescriptor.GetEvents
        Return ComponentModel.TypeDescriptor.GetEvents(Me, True)
    End Function

    Public Function GetEvents(ByVal attributes() As Attribute) As ComponentModel.EventDescriptorCollection Implements ComponentModel.ICustomTypeDescriptor.GetEvents
        Return ComponentModel.TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    ''' <summary>
    ''' One key of the dictionary as a String property named after the key.
    ''' </summary>
    Private Class DictionaryPropertyDescriptor
        Inherits ComponentModel.PropertyDescriptor

        Private pDiccionario As Dictionary(Of String, String)
        Private pClave As String

        Public Sub New(ByVal aDiccionario As Dictionary(Of String, String), ByVal aClave As String)
            ' The key is the descriptor's Name, so the grid shows the key text as the label.
            ' Passing Nothing for attributes gives the property no category or description.
            MyBase.New(aClave, Nothing)
            pDiccionario = aDiccionario
            pClave = aClave
        End Sub

        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Return GetType(String)
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return GetType(DictionaryPropertyGridAdapter)
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Function GetValue(ByVal component As Object) As Object
            ' Reads through the dictionary captured at construction, not through the component
            ' argument. If the key has been removed since GetProperties ran, the indexer throws
            ' KeyNotFoundException.
            Return pDiccionario(pClave)
        End Function

        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            ' CStr turns the grid's value into a String, and Nothing stays Nothing. The indexer
            ' replaces the value, or adds the key again if it has been removed meanwhile.
            pDiccionario(pClave) = CStr(value)
        End Sub

        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return False
        End Function

        Public Overrides Sub ResetValue(ByVal component As Object)
        End Sub

        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            ' With False, the grid treats every value as unchanged from a default and draws it in
            ' regular rather than bold text.
            Return False
        End Function
    End Class

End Class
