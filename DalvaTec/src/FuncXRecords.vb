Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

''' <summary>
''' Writes a structure element into the extension dictionary of its DWG entity and reads it back.
''' The record is a table (PROJECT_STRUCTURES or PROJECT_BRIDGE) holding a sub-dictionary
''' "Field" with one string per field, the layout SupportDrawingSourceAdapter.ReadFieldRecord
''' reads: Label, Name, ClassObject, ClassBridgeObject, Description, KeyParameters, IdStructure,
''' IdElement and Note. IdObject and DWGEntity are not stored; they are taken from the entity
''' when the record is read.
''' </summary>
Public NotInheritable Class FuncXRecords

    Private Const FieldTableName As String = "Field"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Replaces the record of the given table on the entity. A non-empty note is stored as the
    ''' element's Note. Returns False when there is no entity or no element, or the write fails.
    ''' </summary>
    Public Shared Function setXRecords(entity As DwgEntity,
                                       table As StructureElement.tableXRecords,
                                       data As StructureElement,
                                       note As String) As Boolean
        If entity Is Nothing OrElse data Is Nothing Then Return False
        Try
            If Not entity.HasExtensionDictionary Then entity.CreateExtensionDictionary()
            Dim dictionary As DwgDictionary = entity.GetExtensionDictionary()
            If dictionary Is Nothing Then Return False

            ' The table is rebuilt from scratch, so fields of an earlier record never survive.
            dictionary.Remove(table.ToString())
            Dim record As DwgDictionary = dictionary.AddDictionary(table.ToString())
            Dim fields As DwgDictionary = record.AddDictionary(FieldTableName)
            fields.SetString("Label", If(data.Label, String.Empty))
            fields.SetString("Name", data.Name.ToString())
            fields.SetString("ClassObject", data.ClassObject.ToString())
            ' The bridge class is optional; a value outside the enum is stored blank, as readers skip
            ' a blank field but reject an unknown one.
            Dim classBridge As Object = data.ClassBridgeObject
            fields.SetString("ClassBridgeObject",
                             If(classBridge IsNot Nothing AndAlso [Enum].IsDefined(GetType(StructureElement.classBridge), classBridge),
                                classBridge.ToString(), String.Empty))
            fields.SetString("Description", If(data.Description, String.Empty))
            fields.SetString("KeyParameters", If(data.KeyParameter, String.Empty))
            fields.SetString("IdStructure", If(data.IdStructure, String.Empty))
            fields.SetString("IdElement", If(data.IdElement, String.Empty))
            If Not String.IsNullOrEmpty(note) Then data.Note = note
            fields.SetString("Note", If(data.Note, String.Empty))

            data.DWGEntity = entity
            data.IdObject = CStr(entity.ObjectID)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the record of the given table into data (a new element when data is Nothing).
    ''' Returns False when the entity carries no such record or the record cannot be read; data
    ''' then keeps whatever it held.
    ''' </summary>
    Public Shared Function getXRecords(entity As DwgEntity,
                                       ByRef data As StructureElement,
                                       table As StructureElement.tableXRecords) As Boolean
        If entity Is Nothing OrElse Not entity.HasExtensionDictionary Then Return False
        Try
            Dim dictionary As DwgDictionary = entity.GetExtensionDictionary()
            If dictionary Is Nothing Then Return False
            Dim record As DwgDictionary = FindDictionary(dictionary, table.ToString())
            If record Is Nothing Then Return False
            Dim fields As DwgDictionary = FindDictionary(record, FieldTableName)
            If fields Is Nothing Then Return False

            Dim name As StructureElement.typeObject
            Dim classObject As StructureElement.classStructure
            If Not TryParse(FieldValue(fields, "Name"), name) OrElse
               Not TryParse(FieldValue(fields, "ClassObject"), classObject) Then Return False
            ' ClassBridgeObject is optional; a blank or unknown value leaves the default.
            Dim classBridge As StructureElement.classBridge
            Dim hasClassBridge As Boolean = TryParse(FieldValue(fields, "ClassBridgeObject"), classBridge)

            If data Is Nothing Then data = New StructureElement()
            data.Label = FieldValue(fields, "Label")
            data.Name = name
            data.ClassObject = classObject
            If hasClassBridge Then data.ClassBridgeObject = classBridge
            data.Description = FieldValue(fields, "Description")
            data.KeyParameter = FieldValue(fields, "KeyParameters")
            data.IdStructure = FieldValue(fields, "IdStructure")
            data.IdElement = FieldValue(fields, "IdElement")
            data.Note = FieldValue(fields, "Note")
            data.IdObject = CStr(entity.ObjectID)
            data.DWGEntity = entity
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function FindDictionary(parent As DwgDictionary, key As String) As DwgDictionary
        For Each item As KeyValuePair(Of String, Object) In parent
            If String.Equals(item.Key, key, StringComparison.OrdinalIgnoreCase) Then
                Return TryCast(item.Value, DwgDictionary)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>An absent field or one that is not a string reads as an empty string.</summary>
    Private Shared Function FieldValue(fields As DwgDictionary, key As String) As String
        For Each item As KeyValuePair(Of String, Object) In fields
            If String.Equals(item.Key, key, StringComparison.OrdinalIgnoreCase) Then
                Return If(TryCast(item.Value, String), String.Empty)
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>Accepts only names (or numbers) of defined members.</summary>
    Private Shared Function TryParse(Of T As Structure)(text As String, ByRef value As T) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False
        Dim parsed As T
        If Not [Enum].TryParse(text.Trim(), True, parsed) OrElse Not [Enum].IsDefined(GetType(T), parsed) Then Return False
        value = parsed
        Return True
    End Function

End Class
