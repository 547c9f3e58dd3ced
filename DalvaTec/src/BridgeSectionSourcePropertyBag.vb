' Builds a fixed set of named values from a bridge section source and shows them in a PropertyGrid
' through ICustomTypeDescriptor. The constructor gathers the values as ReadOnlyValue records, each
' under a category. They come from the source caption, its data fields, the key parameters parsed
' as JSON, the DWG entity class name and the properties of a 3D element. Each record is wrapped in
' a ReadOnlyValueDescriptor, and both GetProperties overloads return that one collection.
' Descriptors ignore the component passed to them, and AddValue adds numeric suffixes to repeated
' names.
Imports System.ComponentModel

''' <summary>Read-only контейнер свойств источника для PropertyGrid панели «Свойства».</summary>
Friend NotInheritable Class BridgeSectionSourcePropertyBag
    Implements ICustomTypeDescriptor

    ''' <summary>
    ''' Snapshot record taken at construction; the grid never re-reads the source, so later changes
    ''' to the source are not shown.
    ''' </summary>
    Private NotInheritable Class ReadOnlyValue

        Friend Sub New(name As String, category As String, value As Object)

            _Name = name
            _Category = category
            _Value = value

        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Category As String
        Friend ReadOnly Property Value As Object

    End Class

    Private NotInheritable Class ReadOnlyValueDescriptor
        Inherits PropertyDescriptor

        Private ReadOnly _item As ReadOnlyValue

        Friend Sub New(item As ReadOnlyValue)

            ' CategoryAttribute groups the row in the grid, and ReadOnlyAttribute(True) marks it
            ' as non-editable, alongside IsReadOnly.
            MyBase.New(item.Name, New Attribute() {New CategoryAttribute(item.Category), New ReadOnlyAttribute(True)})
            _item = item

        End Sub

        Public Overrides ReadOnly Property ComponentType As Type
            Get

                Return GetType(BridgeSectionSourcePropertyBag)

            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get

                Return True

            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As Type
            Get

                ' The type comes from the stored value so the grid can choose a matching
                ' converter; a Nothing value, such as an empty Description, falls back to String.
                If _item.Value IsNot Nothing Then

                    Return _item.Value.GetType

                End If

                Return GetType(String)

            End Get
        End Property

        Public Overrides Function CanResetValue(component As Object) As Boolean

            Return False

        End Function

        ''' <summary>
        ''' The component argument is ignored; the value comes from the snapshot made in the
        ''' constructor.
        ''' </summary>
        Public Overrides Function GetValue(component As Object) As Object

            Return _item.Value

        End Function

        Public Overrides Sub ResetValue(component As Object)
        End Sub

        ''' <summary>
        ''' The empty body leaves the value unchanged even if the grid tries to write one.
        ''' </summary>
        Public Overrides Sub SetValue(component As Object, value As Object)
        End Sub

        Public Overrides Function ShouldSerializeValue(component As Object) As Boolean

            Return False

        End Function

    End Class

    Friend Sub New(source As BridgeSectionSource)

        Dim values As New List(Of ReadOnlyValue)

        ' A Nothing source adds no values, so the grid shows an empty list.
        If source IsNot Nothing Then

            AddValue(values, "Источник", "Тип", source.Caption)

            If source.Data IsNot Nothing Then

                AddValue(values, "Источник", "Описание", source.Data.Description)
                AddValue(values, "Источник", "ID моста", source.Data.IdStructure)
                AddValue(values, "Источник", "ID элемента", source.Data.IdElement)
                AddValue(values, "Источник", "ObjectID", source.Data.IdObject)

                ' Only text that passes validation is parsed. An ArgumentException during parsing
                ' is swallowed, which drops the parameter rows from that point on but keeps the
                ' rows already added.
                If FuncJson.IsValidJson(source.Data.KeyParameter) Then

                    Try

                        Dim parameters As Dictionary(Of String, Object) = FuncJson.ParseJsonToDictionary(source.Data.KeyParameter)

                        If parameters IsNot Nothing Then

                            ' Each key becomes a row name; a key equal to an earlier name, for
                            ' example "Тип", is shown as "Тип (2)".
                            For Each pair As KeyValuePair(Of String, Object) In parameters
                                AddValue(values, "Параметры элемента", pair.Key, pair.Value)
                            Next

                        End If

                    Catch ex As ArgumentException

                    End Try

                End If

            End If

            ' The ?. operator gives Nothing when there is no entity, and the row is still added
            ' with an empty value.
            AddValue(values, "Источник", "Класс DWG", source.Entity?.GetType().Name)

            Dim element3D As Topomatic.Visualization.Runtime.DwgModel3DElement = TryCast(source.Entity, Topomatic.Visualization.Runtime.DwgModel3DElement)

            If element3D IsNot Nothing AndAlso element3D.Element IsNot Nothing Then

                Try

                    ' DirectCast throws if Element is not a TypedObject; the bare Catch below
                    ' swallows that error and any failure while reading, keeping the rows already
                    ' added.
                    Dim properties As Topomatic.Visualization.ImProperties = DirectCast(element3D.Element, Topomatic.Visualization.TypedObject).GetProperties()

                    If properties IsNot Nothing Then

                        For index As Integer = 0 To properties.Count - 1

                            Dim property_item As Topomatic.Visualization.ImProperty = properties(index)

                            If property_item IsNot Nothing Then

                                AddValue(values, "Свойства 3D-элемента", property_item.Name, property_item.Value)

                            End If

                        Next

                    End If

                Catch

                End Try

            End If

        End If

        ' The descriptors are built once, and True makes the collection read-only.
        _properties = New PropertyDescriptorCollection(values.Select(Function(value) CType(New ReadOnlyValueDescriptor(value), PropertyDescriptor)).ToArray(), True)

    End Sub

    ''' <summary>
    ''' Blank names are skipped. Names must be unique across all categories, compared ordinally:
    ''' adding "ID" three times gives "ID", "ID (2)" and "ID (3)", each found by a linear scan.
    ''' </summary>
    Private Shared Sub AddValue(values As IList(Of ReadOnlyValue), category As String, name As String, value As Object)

        If Not String.IsNullOrWhiteSpace(name) Then

            Dim resultName As String = name
            Dim suffix As Integer = 2

            While values.Any(Function(item) String.Equals(item.Name, resultName, StringComparison.Ordinal))

                resultName = name & " (" & suffix.ToString() & ")"
                suffix += 1

            End While

            values.Add(New ReadOnlyValue(resultName, category, value))

        End If

    End Sub

    Private ReadOnly _properties As PropertyDescriptorCollection

    Public Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes

        Return AttributeCollection.Empty

    End Function

    Public Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName

        Return "BridgeSectionSourcePropertyBag"

    End Function

    Public Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName

        Return Nothing

    End Function

    Public Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter

        Return New TypeConverter()

    End Function

    Public Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent

        Return Nothing

    End Function

    Public Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty

        Return Nothing

    End Function

    Public Function GetEditor(editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor

        Return Nothing

    End Function

    Public Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents

        Return EventDescriptorCollection.Empty

    End Function

    Public Function GetEvents(attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents

        Return EventDescriptorCollection.Empty

    End Function

    Public Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties

        Return _properties

    End Function

    ''' <summary>
    ''' The attribute filter is ignored, and the same unfiltered collection is returned.
    ''' </summary>
    Public Function GetProperties(attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties

        Return _properties

    End Function

    Public Function GetPropertyOwner(pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner

        ' The owner is the bag itself, which matches the ComponentType that the descriptors
        ' report.
        Return Me

    End Function

End Class
