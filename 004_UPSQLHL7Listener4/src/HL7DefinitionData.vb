''' <summary>
''' Describes an HL7 segment as an ordered list of field definitions, each linked to a data type
''' definition that holds its components. The DataTable constructor selects the rows for one segment
''' sorted by field number, builds a field for each row and resolves its data type through the
''' parent definition's GetDataType. HL7DataTypeDef.Fill loads components from the parent
''' definition's HL7_DATATYPECOMPONENTS table. Field, field description and component lookups are
''' all 1-based and return placeholder values when out of range. Clone creates new field objects,
''' but the copy shares the parent definition and the data type objects with the original.
''' </summary>
Public Class HL7DataSegmentDef
    Dim _SegmentName As String = ""
    ''' <summary>
    ''' Field and FieldDescription read position intIndex - 1, so they take the field number from
    ''' list order, not from each entry's FieldNumber.
    ''' </summary>
    Dim _Fields As New List(Of HL7DataFieldDef)
    ''' <summary>
    ''' Parent definition, used to resolve data types for fields, including the "ST" type given to
    ''' placeholder fields.
    ''' </summary>
    Dim _MyDefinition As HL7DefinitionDataClass

    ''' <summary>
    ''' Get's the total number of defined fields (iFields.Count).
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property DefinedFieldCount() As Integer
        Get
            Return _Fields.Count
        End Get
    End Property

    ''' <summary>
    ''' Accessor returns the actual Fields collection
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Fields() As List(Of HL7DataFieldDef)
        Get
            Return _Fields
        End Get
    End Property

    ''' <summary>
    ''' Indexer Accessor returns Description for the specified Field ID.
    ''' </summary>
    ''' <value>Integer Field ID. The Segment Name is considered to be Field 0 (Zero)</value>
    ''' <returns>Description String</returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property FieldDescription(ByVal intIndex As Integer) As String
        Get
            ' An empty list returns "Unknown" even for index 0, so the segment-name label only
            ' appears once at least one field is loaded.
            If _Fields.Count = 0 Then Return "Unknown"

            ' With 5 fields, index 3 returns _Fields(2).Description, index 0 returns the read-only
            ' segment-name label, and -1 or 6 return "Unknown".
            Select Case intIndex
                Case 1 To DefinedFieldCount
                    Return _Fields(intIndex - 1).Description
                Case 0
                    Return "Segment Name - ReadOnly"
                Case Else
                    Return "Unknown"
            End Select

        End Get
    End Property
    ''' <summary>
    ''' Returns the Data Field object from the Segment.  Automatically processes creating
    ''' a Field object for fields that are not yet defined.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Field(ByVal intIndex As Integer) As HL7DataFieldDef
        Get
            ' An out-of-range index builds a new placeholder on each call, and it is never stored,
            ' so changes made to it are lost. The placeholder has IsDefined = False and is typed
            ' "ST" through MyDefinition.
            If intIndex >= 1 And intIndex <= DefinedFieldCount() Then
                Return _Fields(intIndex - 1)
            Else
                Return New HL7DataFieldDef() With {.FieldNumber = intIndex, .DataTypeName = "Unknown",
                    .Description = "Undefined Field",
                    .Notes = "Field #" & intIndex & " is not defined in this HL7 Definition for segment [" & _SegmentName & "]", .SegmentName = _SegmentName, .IsDefined = False,
                    .HL7DataType = MyDefinition.GetDataType("ST")}
            End If
        End Get
    End Property

    ' REQUIRES AN HL7DefinitionClass to be defined first.
    ' THE HL7DataSegmentDef always belongs to an HL7 Definition.
    Friend Sub New(ByVal oParent As HL7DefinitionDataClass,
                              ByVal strSegmentName As String, Optional strDescription As String = "",
                              Optional strNotes As String = "", Optional strGUID As String = "", Optional intRecordID As Integer = 0)
        ' This constructor leaves the field list empty, so callers add fields through the Fields
        ' list.
        _SegmentName = strSegmentName
        Description = strDescription
        Notes = strNotes
        ItemGUID = strGUID
        Record_ID = intRecordID
        MyDefinition = oParent

    End Sub
    ''' <summary>
    ''' Used by Clone, which assigns MyDefinition itself. A bare instance has no parent for
    ''' placeholder lookups.
    ''' </summary>
    Private Sub New()
    End Sub
    Public Function Clone() As HL7DataSegmentDef
        ' Each field is copied through its own Clone, so the copy's list and field objects are
        ' independent of the original. MyDefinition and each field's HL7DataType stay shared
        ' references.
        Dim oTarget As New HL7DataSegmentDef
        With oTarget
            .SegmentName = SegmentName
            .Description = Description
            .Notes = Notes
            .ItemGUID = ItemGUID
            .IsDefined = IsDefined
            .Record_ID = Record_ID
            .MyDefinition = MyDefinition
            Dim c As Integer
            For c = 0 To Me.Fields.Count - 1
                .Fields.Add(Fields.Item(c).Clone)
            Next
        End With

        Return oTarget
    End Function

    Friend Property MyDefinition() As HL7DefinitionDataClass
        Get
            Return _MyDefinition

        End Get
        Set(ByVal value As HL7DefinitionDataClass)
            _MyDefinition = value
        End Set
    End Property

    ''' <summary>
    ''' Expects dt to have the columns Segment, FieldNumber, HL7DataType, Description and Notes.
    ''' </summary>
    Friend Sub New(ByVal oParent As HL7DefinitionDataClass, ByVal strSegmentName As String, ByVal dt As DataTable, Optional strDescription As String = "",
                                                                        Optional strNotes As String = "", Optional strGUID As String = "", Optional intRecordID As Integer = 0)
        MyDefinition = oParent
        _SegmentName = strSegmentName
        Description = strDescription
        Notes = strNotes
        ItemGUID = strGUID
        Record_ID = intRecordID

        ' SQuote quotes the segment name inside the filter expression. Sorting by FieldNumber
        ' makes list order follow field numbers; for example, "PID" rows stored as 3, 1, 2 load as
        ' 1, 2, 3.
        Dim dv As New DataView(dt) With {.RowFilter = "Segment = " & SQuote(Me.SegmentName), .Sort = "FieldNumber"}
        ' With no matching rows the segment keeps zero fields, and FieldDescription then answers
        ' "Unknown" for every index.
        If dv.Count = 0 Then Exit Sub
        Dim X As Integer
        For X = 0 To dv.Count - 1
            ' IntFromDB gives 0 and StringFromDB gives "" when a column value can't be converted,
            ' so bad rows still load with default values.
            Dim oField As New HL7DataFieldDef() With {.FieldNumber = IntFromDB(dv(X)("FieldNumber")), .DataTypeName = StringFromDB(dv(X)("HL7DataType")),
            .Description = StringFromDB(dv(X)("Description")),
            .Notes = StringFromDB(dv(X)("Notes")), .SegmentName = _SegmentName}
            ' The type is looked up by the name read from the row, through the parent passed in
            ' here.
            oField.HL7DataType = oParent.GetDataType(oField.DataTypeName)
            If IsNothing(oField) Then Continue For
            _Fields.Add(oField)

        Next

    End Sub

    ''' <summary>
    ''' Stays True for loaded segments. Placeholder fields returned by Field set their own IsDefined
    ''' to False.
    ''' </summary>
    Public Property IsDefined() As Boolean = True

    Public Property SegmentName() As String
        Get
            Return _SegmentName
        End Get
        Friend Set(ByVal value As String)
            _SegmentName = value
        End Set
    End Property

    Public Property Description() As String = ""

    Public Property Notes() As String = ""

    Friend Property ItemGUID() As String = ""

    Friend Property Record_ID() As Integer = 0

End Class
''' <summary>
''' Defines one field of a segment. FieldNumber, DataTypeName, SegmentName and HL7DataType have
''' Friend setters, so only code in this assembly assigns them.
''' </summary>
Public Class HL7DataFieldDef
    Dim _HL7DataType As HL7DataTypeDef

    ''' <summary>
    ''' DataTypeName stays "Undefined" and HL7DataType stays Nothing until the owning segment fills
    ''' them in.
    ''' </summary>
    Public Sub New()
        InstanceNumber = 1
        IsDefined = True
        SegmentName = ""
        RecordID = 0
        ItemGUID = ""
        FieldNumber = 0
        DataTypeName = "Undefined"
        Description = ""
        Notes = ""

    End Sub

    ''' <summary>
    ''' Used when the owner object has multiple instances of the same field.
    ''' Default instance number is one (1).
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property InstanceNumber() As Integer

    Public Function Clone() As HL7DataFieldDef
        ' HL7DataType is copied as a reference, so the clone and the original point to the same
        ' type definition.
        Return New HL7DataFieldDef() With {.HL7DataType = HL7DataType, .DataTypeName = DataTypeName,
        .Description = Description,
        .FieldNumber = FieldNumber,
        .IsDefined = IsDefined,
        .ItemGUID = ItemGUID,
        .Notes = Notes,
        .RecordID = RecordID,
        .SegmentName = SegmentName,
        .InstanceNumber = Me.InstanceNumber}
    End Function

    Public Property HL7DataType() As HL7DataTypeDef
        Get
            Return _HL7DataType
        End Get
        Friend Set(ByVal value As HL7DataTypeDef)
            _HL7DataType = value
        End Set
    End Property

    Public Property IsDefined() As Boolean

    ''' <summary>
    ''' Returns the Description of the specified Component of the field's data type.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property ComponentDescription(ByVal intComponentNumber As Integer) As String
        Get


            ' Every failing check returns the same text. For a type with 3 components, index 2
            ' returns ComponentList(1).Description, while 0 or 4 returns "Undefined String Data".
            If Not IsDefined Then Return "Undefined String Data"
            If IsNothing(HL7DataType) Then Return "Undefined String Data"
            ' NumOfComponents counts the raw list before the ComponentList getter can add its
            ' default. So on an unfilled type every index returns the fallback text.
            If intComponentNumber < 1 Or intComponentNumber > HL7DataType.NumOfComponents Then Return "Undefined String Data"
            Return HL7DataType.ComponentList(intComponentNumber - 1).Description
        End Get
    End Property

    Public Property SegmentName() As String
        Get
            Return _SegmentName
        End Get
        Friend Set(ByVal value As String)
            _SegmentName = value
        End Set
    End Property
    Dim _SegmentName As String = ""

    Friend Property RecordID() As Integer

    Friend Property ItemGUID() As String

    Public Property FieldNumber() As Integer
        Get
            Return _FieldNumber
        End Get
        Friend Set(ByVal value As Integer)
            _FieldNumber = value
        End Set
    End Property
    Dim _FieldNumber As Integer = 0

    Public Property DataTypeName() As String
        Get
            Return _DataTypeName
        End Get
        Friend Set(ByVal value As String)
            _DataTypeName = value
        End Set
    End Property
    Dim _DataTypeName As String = "Undefined"

    Public Property Description() As String

    Public Property Notes() As String

End Class

''' <summary>
''' Describes an HL7 data type and its ordered components, which Fill loads from the definition's
''' component table.
''' </summary>
Public Class HL7DataTypeDef


    Public Property DataTypeName() As String = ""

    ''' <summary>
    ''' Number of Components must be at least One for every DataType (according to HL7).
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NumOfComponents() As Integer
        Get
            ' Reads the raw list, so this can be 0 until ComponentList or Fill inserts a default
            ' component.
            Return _ComponentList.Count
        End Get
    End Property

    Public Property Description() As String = "Undefined"

    Public Property Instructions() As String = ""

    Public Property Notes() As String = ""

    Public ReadOnly Property HasMultipleComponents() As Boolean
        Get
            ' A single-component type, including the "ST" default, returns False.
            Return (NumOfComponents > 1)
        End Get
    End Property

    Public Property ItemGUID() As String = ""

    Public Property Category() As String = ""

    Public Property Record_ID() As Integer = 0

    Public Property BaseType() As String = "Undefined"

    ''' <summary>
    ''' Friend access lets code in this assembly change the list directly, without going through the
    ''' getter's default.
    ''' </summary>
    Friend _ComponentList As New List(Of HL7DataTypeComponentDef)

    Public ReadOnly Property ComponentList() As List(Of HL7DataTypeComponentDef)
        Get

            ' Reading the list changes it when empty: a single "ST" component gets a fresh GUID,
            ' and after that NumOfComponents returns 1.
            If _ComponentList.Count = 0 Then
                Dim oComp As New HL7DataTypeComponentDef() With {.ComponentNumber = 1,
                    .ComponentTypeName = "ST", .Description = "Undefined String Data", .Notes = "", .ItemGUID = Guid.NewGuid.ToString, .ParentDataTypeName = DataTypeName}
                _ComponentList.Add(oComp)
            End If

            Return _ComponentList
        End Get
    End Property
    ''' <summary>
    ''' Clears the list first and rebuilds it. On any exception it returns False and may leave the
    ''' list empty or partly filled.
    ''' </summary>
    Public Function Fill(ByVal oHL7Def As HL7DefinitionDataClass) As Boolean
        Try
            _ComponentList.Clear()
            Dim dv As DataView

            With oHL7Def
                dv = New DataView(.InternalTable("HL7_DATATYPECOMPONENTS")) With {.RowFilter = "HL7TYPE = " & SQuote(DataTypeName),
                    .Sort = "Component"}
            End With

            ' The "*" type takes priority over any rows in the table and always gets its single
            ' descriptive component.
            If DataTypeName = "*" Then  ' HL7v2.8 Special Case.  Not part of the actual spec.
                Dim oComp As New HL7DataTypeComponentDef() With {.ComponentNumber = 1,
                    .ComponentTypeName = "ST",
                    .Description = "SPECIAL can be ANY HL7 data type.",
                    .Notes = "Refer to your HL7 documentation for the specific instructions on how to process this field.",
                    .ItemGUID = Guid.NewGuid.ToString, .ParentDataTypeName = DataTypeName}
                _ComponentList.Add(oComp)
                Return True
            End If

            ' No rows for the type gives one default "ST" component, so a successful Fill always
            ' leaves at least one component.
            If dv.Count = 0 Then
                Dim oComp As New HL7DataTypeComponentDef() With {.ComponentNumber = 1,
                    .ComponentTypeName = "ST", .Description = "Undefined String Data", .Notes = "", .ItemGUID = Guid.NewGuid.ToString, .ParentDataTypeName = DataTypeName}
                _ComponentList.Add(oComp)
            Else
                Dim intX As Integer
                For intX = 0 To dv.Count - 1
                    ' ComponentNumber comes from the row, but ComponentDescription indexes by list
                    ' position, which the Component sort keeps in the same order.
                    Dim oComp As New HL7DataTypeComponentDef() With {.ComponentNumber = IntFromDB(dv(intX)("Component")),
                        .ComponentTypeName = StringFromDB(dv(intX)("ComponentType")), .Description = StringFromDB(dv(intX)("Description")),
                                                                            .Notes = StringFromDB(dv(intX)("Notes")), .ItemGUID = StringFromDB(dv(intX)("ItemGUID")), .ParentDataTypeName = DataTypeName}
                    _ComponentList.Add(oComp)
                Next
            End If

            Return True

        Catch ex As Exception
            Return False

        End Try
    End Function
End Class
''' <summary>
''' One component of a data type. DataValue lets a copy carry a value next to its definition text.
''' </summary>
Public Class HL7DataTypeComponentDef

    Public Property ParentDataTypeName() As String = ""

    Public Property ComponentNumber() As Integer = 0

    ''' <summary>
    ''' GUID used to support export/import operations.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ItemGUID() As String = ""

    Public Property Description() As String = "Unknown"

    Public Property ComponentTypeName() As String = "ST"

    ''' <summary>
    ''' Additional Help text. This is not provided in the master definition database
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Notes() As String = ""

    Public Property DataValue() As String = ""

    Public Property IsDefined() As Boolean = True

    ''' <summary>
    ''' Copies every property, so the clone has no references back to the original.
    ''' </summary>
    Public Function Clone() As HL7DataTypeComponentDef
        Return New HL7DataTypeComponentDef() With {.ComponentNumber = ComponentNumber,
           .ComponentTypeName = ComponentTypeName, .DataValue = DataValue, .Description = Description, .IsDefined = IsDefined, .ItemGUID = ItemGUID, .Notes = Notes,
            .ParentDataTypeName = ParentDataTypeName}
    End Function
End Class
