' Stand-in of the host framework: the field list of a generic record object.

Namespace SAFTypeLibNET

    Public Class SAFFields
        Implements ISAFFields

        Friend ReadOnly Items As New List(Of SAFField)

        Public Sub Clear() Implements ISAFFields.Clear
            Items.Clear()
        End Sub

        Public Function newField() As ISAFField Implements ISAFFields.newField
            Return New SAFField()
        End Function

        Public Sub Add(ByVal field As ISAFField) Implements ISAFFields.Add
            Items.Add(CType(field, SAFField))
        End Sub

        ''' <summary>
        ''' The field of that name (ignoring case), or Nothing.
        ''' </summary>
        Friend Function Find(ByVal name As String) As SAFField
            Return Items.Find(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

    Public Class SAFField
        Implements ISAFField

        Private ReadOnly mAttributes As New Dictionary(Of ISAFFieldAttributeEnum, Object)
        Private ReadOnly mLinkProperty As New SAFProperty

        Public Property Name As String Implements ISAFField.Name
        Public Property FType As SAFDataType Implements ISAFField.FType
        Public Property Size As Integer Implements ISAFField.Size
        Public Property IndexType As IndexTypeEnum Implements ISAFField.IndexType
        Public Property DefaultValue As Object Implements ISAFField.DefaultValue
        Public Property LinkObject As String Implements ISAFField.LinkObject
        Public Property LinkAttributes As LinkAttributeEnum Implements ISAFField.LinkAttributes
        Public Property LinkQuery As String Implements ISAFField.LinkQuery

        Public Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Object Implements ISAFField.Attributes
            Get
                Return mAttributes.GetValueOrDefault(index)
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFField.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

        Friend ReadOnly Property IsLink As Boolean
            Get
                Return FType = SAFDataType.SAFObject
            End Get
        End Property

    End Class

    Public Class SAFProperty
        Implements ISAFProperty

        Public Property Name As String Implements ISAFProperty.Name
        Public Property Value As Object Implements ISAFProperty.Value
    End Class

End Namespace
