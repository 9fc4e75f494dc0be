Imports System.Runtime.InteropServices
''' <summary>An HL7Segment Object represents a single segment in an HL7 Message.
''' HL7 segments can contain alpha-numeric characters, and other charaters as defined in the HL7 standard.
''' <para>This class will trap and store exceptions in memory. To retrieve exceptions see the 
''' LastException property.</para>
''' </summary>
Public Class HL7Segment
    ''' <summary>
    ''' Each segment, field and component keeps its own latch. Errors recorded on a field or
    ''' component do not show up here.
    ''' </summary>
    Private _LastException As New HL7Exception
    ''' <summary>Gets an HL7Exception object containing the details of the last 
    ''' error or exception encountered
    ''' </summary>
    ''' <value>HL7Exception Object</value>
    ''' <remarks>If HL7Exception.IsException is True, LastException contains Error or Exception details</remarks>
    ReadOnly Property LastException() As HL7Exception
        Get
            Return _LastException
        End Get
    End Property

    ''' <summary>Clears the Exception Latch in the LastException Property
    ''' </summary>
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub

    ''' <summary>(Internal Use Only) Sets the latch in the LastException Property to say there was an error
    ''' </summary>
    ''' <param name="strErrorMessage">Desciption of the Exception</param>
    ''' <param name="strErrorMethod">(Optional) Method Name or identifier</param>
    ''' <param name="nErrorNumber">(optional) Number to identify specific errors</param>
    Private Sub SetException(ByVal strErrorMessage As String,
                             Optional ByVal strErrorMethod As String = "",
                             Optional ByVal nErrorNumber As Integer = 0)
        Try
            ' Recording an error never throws, because a failure inside the latch is swallowed.
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Error number latched by the SegmentName setter when a name is rejected.
    ''' </summary>
    Const _InValidPropertyErrorNumber As Integer = 54544

    ''' <summary>Gets or Sets the Segment Name for this segment.  Cannot be Null.</summary>
    Property SegmentName() As String
        Set(ByVal value As String)
            Dim strValue As String = value.Trim.ToUpper
            ' The name is checked after Trim and ToUpper, so " pid" is stored as "PID". A wrong
            ' length latches an error and leaves the previous name unchanged.
            If Len(strValue) <> 3 Then
                SetException("Invalid Segment Name [" & value & "]. Segment names must be 3 characters only.", "SegmentName.Set()", _InValidPropertyErrorNumber)
                Exit Property
            End If
            ' ParentMessage and its controller must already be set. Both constructors assign
            ' _ParentMessage before any name is stored.
            If Not ParentMessage.ParentHL7Controller.Utilities.StringIsAlphaNumeric(strValue) Then
                SetException("Invalid Segment Name [" & value & "]", "SegmentName.Set()", _InValidPropertyErrorNumber)
                Exit Property
            End If
            _SegmentName = strValue

        End Set
        Get
            Return _SegmentName
        End Get
    End Property
    Friend _ParentMessage As HL7Message
    Friend _SegmentName As String = ""


    Private _Fields As New SortedList(Of Integer, HL7Field)
    Private _Index As Integer = 0
    Friend Sub New(ByVal oParentMessage As HL7Message)
        _ParentMessage = oParentMessage
        If LastException.IsException = True Then
            Throw New System.Exception(LastException.ExceptionMessage)
        End If
    End Sub

    Private Function CleanSegmentValue(ByVal strValue As String) As String
        Try
            ' Markers are stripped before the name and fields are split, so they never end up in
            ' the first or last field. Any failure returns "" and latches an error.
            Dim strReturn As String = Replace(strValue, ParentMessage.BOM, "")
            'Remove message end characters
            If InStr(strReturn, ParentMessage.EOM) > 0 Then
                strReturn = Replace(strReturn, ParentMessage.EOM, "")
            End If

            If InStr(strReturn, ParentMessage.SegmentDelimiter) > 0 Then
                strReturn = Replace(strReturn, ParentMessage.SegmentDelimiter, "")
            End If

            If ParentMessage.SegmentDelimiter = vbCr Then
                If InStr(strReturn, vbCrLf) > 0 Then
                    strReturn = Replace(strReturn, vbCrLf, vbCr)
                End If
            End If
            Return strReturn
        Catch ex As Exception
            SetException(ex.Message, "CleanSegmentValue()", 877653)
            Return ""
        End Try

    End Function

    ''' <summary>Returns the number of fields in the segment/returns>
    Public ReadOnly Property FieldCount() As Integer
        Get
            Return _Fields.Count
        End Get
    End Property

    ''' <summary>Trims the segment fields to a maximum number of field
    ''' </summary>
    ''' <param name="MaxFields">Trims the segment fields to a maximum number of field
    ''' </param>
    ''' <returns>Returns True if trim worked, Returns False If there were errors.
    ''' </returns>
    Public Function TrimFieldsTo(ByVal MaxFields As Integer) As Boolean
        Try
            'If it is the MSH field, clear the segment
            If SegmentName = "MSH" And MaxFields < 3 Then
                'clear Fields
                Clear()
                Return True
            End If
            If MaxFields < 1 Then
                'clear Fields
                Clear()
                Return True
            End If
            With _Fields
                Do While .Count > MaxFields
                    ' Keys run 1 to Count, so removing the last position drops the
                    ' highest-numbered field and leaves no gap.
                    .RemoveAt(.Count - 1)
                Loop
            End With
            Return True
        Catch ex As Exception
            SetException(ex.Message, "PadFieldsTo()", 548709)
            Return False
        End Try
    End Function

    ''' <summary>Appends empty field objects to the MaximumFieldsInSegment.</summary>
    ''' <param name="MaxFields">Pads the segment with empty fields to a maximum number of fields
    ''' </param>
    ''' <returns>Returns True if padding worked, Returns False If there were errors.
    ''' </returns>
    Public Function PadFieldsTo(ByVal MaxFields As Integer) As Boolean
        Try
            With _Fields
                ' Each new field gets key Count + 1, so this assumes keys 1 to Count already
                ' exist. A key clash makes Add throw, which is caught below and reported as False.
                ' Starting from 3 fields, padding to 5 adds fields 4 and 5.
                Do While .Count < MaxFields
                    Dim oField As New HL7Field(Me)
                    oField.Index = .Count + 1
                    .Add(oField.Index, oField)
                    If oField.Index = MaxFields Then Exit Do
                Loop
            End With
            Return True
        Catch ex As Exception
            SetException(ex.Message, "PadFieldsTo()", 548709)
            Return False
        End Try
    End Function

    ''' <summary>Gets or Sets the Field Objects in this segment.  The Index property of this object is readonly
    ''' <para>If you set this property it will overwrite the Value of the Field at the Index position.  If the 
    ''' overwrite value contains a REPEAT DELIMITER the full value will be stored in the specified field with
    ''' all of the instances of the repeat separated field.  This is the best way to set the value of multiple
    ''' instances of a particular field.</para>
    ''' <para>The Field property returns the Nth field in the segment based on the Index property value.
    ''' The first (1st) field is the segment indentifier and the value of FieldDelimiter. All other fields
    ''' follow.  The maximum number of fields created in a segment by the PadFieldsTo() procedure
    ''' will depend on the Maximum value set by MaximumFieldsInSegment() which by default is 25.
    ''' There are limits to this value but allows the user to set the appropriate maximum value
    ''' for the current implementations. Fields in a segment contain one, and only one value. 
    ''' Field values generally contain 1 or more components. Those 
    ''' components are delimited by the text in the ComponentDelimiter property.</para>
    ''' <para>Although the normal operator for padding a segment is to place the VALUE in the first field 
    ''' of the segment, in fact the value can be anything, and in some cases the current version of HL7 
    ''' Spec supports more than one value for some fields. To support those incidences, the Field property
    ''' includes a second parameter. If you set the optional blnPadifNotPresent to True (default) The Segment
    ''' object must add blank fields if you ask for one that is not there. However, in high volume cases where
    ''' you know the value is present, or in cases where you are just checking for the value and blanks...
    ''' eg. If Segment("EVN", false).field(2).value = "" then
    ''' </para>
    ''' <para>In the example above there is no Eval action in the code so           </para>
    ''' </summary>
    ''' <value>Index = Nth field you want as defined in the segment definition. If there is no instance
    ''' of the field an error message is created.</value>
    ''' <remarks>net</remarks>
    Default Property Field(ByVal Index As Integer, Optional ByVal blnPadIfNotPresent As Boolean = True) As HL7Field
        Get
            With _Fields
                If blnPadIfNotPresent = True Then
                    'check to see if the field count has to be adjusted.
                    If .Count < Index Then
                        'by assigning a value to the last field in .Count we cause it to be created
                        'this is faster than puttinga  test in the creation loop
                        PadFieldsTo(Index)
                    End If
                End If


                ' Index 0 or less is never a key, so it latches an error and returns Nothing even
                ' with padding on. With padding off, a missing field does the same.
                If .IndexOfKey(Index) < 0 Then
                    'key is invalid
                    SetException("Field #" & Index.ToString & " does not exist In the segment")
                    Return Nothing
                Else
                    Return .Item(Index)
                End If
            End With

        End Get
        Friend Set(ByVal value As HL7Field)
            ' Field positions start at 1; 0 or less is ignored without an error.
            If Index <= 0 Then Exit Property
            With _Fields
                If .Count < Index Then
                    'by assigning a value to the last field in .Count we cause it to be created
                    'this is faster than puttinga  test in the creation loop
                    PadFieldsTo(Index)
                End If


                If .IndexOfKey(Index) < 0 Then
                    While .Count < Index
                        Dim oField As New HL7Field(Me)
                        oField.Index = .Count + 1
                        .Add(oField.Index, oField)
                        If oField.Index = Index Then Exit While
                    End While
                Else
                    ' The given object replaces the stored one as is. Its own Index is not set
                    ' here, and the MSH handling in fields and components reads that Index.
                    .Item(Index) = value

                End If
            End With
        End Set
    End Property

    ''' <summary>
    ''' <para>Truncates the HL7Segment to Zero fields, by removing all field objects.</para>
    ''' <para>You would normally use this procedure when you are needing to redact or add fields to the segment.
    ''' Alternately, you can set the Value of the HL7Segment directly and this procedure is used in the background.  
    ''' </para>
    ''' </summary>
    Public Sub Clear()
        _Fields.Clear()
    End Sub

    ''' <summary>Gets or Sets the Index of this Segment in the HL7Message Segments Collection
    ''' </summary>
    ''' <value>Readonly property</value>
    ''' <returns>Integer</returns>
    ''' <remarks>To change the index of a segment in the segment list, you must employ methods in the 
    ''' HL7Segments Collection object.
    ''' </remarks>
    Property Index() As Integer
        Get
            Return _Index
        End Get
        Friend Set(ByVal value As Integer)
            _Index = value
        End Set
    End Property


    ''' <summary>Gets or Sets an entire segment to an HL7 Formatted Value</summary>
    ''' <returns>returns an HL7 Formatted value representing the state of the segment.</returns>
    ''' <remarks>If your system assumes all segment fields are separated by the default 
    ''' field delimiter you can create them in one step using this property. If the Segment delimiter 
    ''' is something other than the HL7 Standard "|" just assign your value to the value property and
    ''' it will parse it automatically.  NOTE: In MSH assignments, you should place the segment delimiter
    ''' to "|" in the REAL MESSAGE.  This ALWAYS represents the VALUE of the message. In cases where the client
    ''' must have something else replace the "|" AFTER you assigned the MESSAGE value.
    ''' </remarks>
    Public Property Value() As String
        Set(ByVal value As String)
            Me.ClearErrors()
            Dim strText As String = CleanSegmentValue(value)
            'allow for name less segments (FileCnt Segment)
            Dim strName As String = strText
            ' Text shorter than 3 characters is used whole as the name. The length check in
            ' SegmentName then latches an error and the check below throws.
            If Len(strName) >= 3 Then
                strName = Mid$(strText, 1, 3).ToUpper
            End If

            SegmentName = strName.ToUpper

            ' The latch is cleared first, so only an error from this assignment throws. A failure
            ' inside CleanSegmentValue lands here too.
            If LastException.IsException = True Then
                Throw New System.Exception(LastException.ExceptionMessage)
            End If

            'Check for MSH and assign the message Separators
            'first MSH sub field is field separator, second is encoding characters
            If SegmentName = "MSH" AndAlso Len(strText) >= 9 Then
                With ParentMessage
                    .FieldDelimiter = Mid(strText, 4, 1)
                    .SetEncodingCharacters(Mid(strText, 5, 4))
                End With

            End If
            ' Fields from any earlier value are discarded, so assigning Value replaces the whole
            ' segment.
            Clear()

            'Parse the field values 
            Dim arValues() As String
            arValues = Split(strText, ParentMessage.FieldDelimiter)
            ' Text with no field delimiter leaves the segment with zero fields. arValues(0) is
            ' always the name and is never stored as a field.
            If UBound(arValues) > 0 Then
                If SegmentName <> "MSH" Then
                    If SegmentName = "MSA" Then

                    End If
                    Dim lngIndex As Integer
                    For lngIndex = 1 To UBound(arValues)
                        Dim oField As New HL7Field(Me)
                        oField.Index = _Fields.Count + 1
                        oField.Value = arValues(lngIndex)
                        _Fields.Add(oField.Index, oField)
                    Next
                Else
                    'The MSH Segment is cumbersome since the first field is the segment
                    'delimiter, the second field is the encoding characters and after that
                    'they are normal fields.  This complicates the process.  I am writing
                    'it here to try and isolate the repetitive handling that would otherwise
                    'occur.
                    If UBound(arValues) > 2 Then
                        'first field is pipe

                        Dim oField As New HL7Field(Me)
                        oField.Index = 1
                        _Fields.Add(1, oField)
                        'second field is encoding characters
                        oField = New HL7Field(Me)
                        oField.Index = 2
                        _Fields.Add(2, oField)
                        'remaining fields begin with MSH value
                        Dim lngIndex As Integer
                        ' For MSH the field delimiter itself is MSH-1, so array entry n is field
                        ' n+1. In "MSH|^~\&|A|B", arValues(1) is the encoding characters (MSH-2)
                        ' and arValues(2) = "A" becomes field 3. Fields 1 and 2 above stay empty
                        ' because their text is always read back from the message delimiters.
                        For lngIndex = 2 To UBound(arValues)
                            oField = New HL7Field(Me)
                            oField.Index = _Fields.Count + 1
                            oField.Value = arValues(lngIndex)
                            _Fields.Add(oField.Index, oField)
                        Next
                    End If
                End If
            End If
        End Set
        Get
            ' Delimiters are read from the parent message on every call, so changing them after
            ' parsing changes how the segment is rebuilt.
            Dim sbValue As New Text.StringBuilder(SegmentName.ToUpper)

            Dim lngIndex As Integer
            If SegmentName = "MSH" Then
                'For The MSH Segment the first field is the segment
                'delimiter, the second field is the encoding characters and after that
                'they are normal fields.  This complicates the process.  I am writing
                'it here to try and isolate the repetitive handling that would otherwise
                'occur.
                Dim strText As String = _ParentMessage.FieldDelimiter & _ParentMessage.ComponentDelimiter _
                                    & _ParentMessage.RepeatDelimiter & _ParentMessage.EscapeDelimiter & _ParentMessage.SubComponentDelimiter

                ' No delimiter goes before MSH-1 because MSH-1 is the field delimiter itself. The
                ' result starts "MSH|^~\&", and fields 3 onward follow, each prefixed with the
                ' delimiter.
                sbValue.Append(strText)
                If _Fields.Count > 2 Then
                    With _Fields
                        'remaining fields begin with MSH value
                        For lngIndex = 3 To .Count
                            Dim oField As HL7Field = .Item(lngIndex)
                            sbValue.Append(_ParentMessage.FieldDelimiter & oField.Value)
                        Next
                    End With
                Else
                    sbValue.Append(_ParentMessage.FieldDelimiter)
                End If
            Else
                'All other fields
                With _Fields
                    ' Item takes a key, not a position, so this relies on the keys running exactly
                    ' 1 to Count with no gaps. PadFieldsTo, TrimFieldsTo and the parser keep that
                    ' numbering.
                    For lngIndex = 1 To .Count
                        Dim oField As HL7Field = .Item(lngIndex)
                        sbValue.Append(_ParentMessage.FieldDelimiter & oField.Value)
                    Next
                End With
            End If
            'version 1.1 - null fields are only removed from the end of the row, not other places. 
            'this change corrects the value reported in trailing null fields.
            Dim strValue As String = sbValue.ToString
            sbValue.Clear()
            'IF FIELD COUNT = 0 THEN RETURN SEGMENT INDICATOR
            'version 1.08 12/12/2013 added ending delimiters
            strValue = strValue.TrimEnd(_ParentMessage.FieldDelimiter.ToCharArray)
            ' A segment with no fields left still ends with one delimiter, e.g. "EVN|".
            If Len(strValue) = 3 Then strValue &= _ParentMessage.FieldDelimiter
            Return strValue
        End Get
    End Property


    ''' <summary>Constructor for the HL7Segment Object.  Requires the HL7Message Object
    '''	that owns this instance.  (eg. Dim newSegment as new HL7Segment(me))
    ''' </summary>
    ''' <param name="oParentMessage">Object reference to the OWNER of this instance.
    ''' (ie. "Me" in the HL7Message Class)</param>
    ''' <param name="strSegmentValue">Complete Segment Delimited Value</param>
    Public Sub New(ByVal oParentMessage As HL7Message, ByVal strSegmentValue As String)
        ' This must be set before Value, because parsing reads delimiters and utilities through
        ' ParentMessage. The Value setter throws on a latched error, so this constructor can
        ' throw.
        _ParentMessage = oParentMessage
        Value = strSegmentValue
    End Sub

    ''' <summary>Gets A pointer (of sorts) to the Parent Message For this Segment Object.  This property is 
    ''' is readonly.</summary>
    ReadOnly Property ParentMessage() As HL7Message
        Get
            Return _ParentMessage
        End Get
    End Property


End Class

''' <summary>An HL7 Field contains 1 or more Components.  Components are sub-divisions of a larger value. 
''' HL7 field values are delimited by the "^" character. 
''' <para>This class will trap and store exceptions in memory. To retrieve exceptions see the 
''' LastException property.</para>
''' </summary>
Public Class HL7Field

    Private _LastException As New HL7Exception
    ''' <summary>Gets an HL7Exception object containing the details of the last 
    ''' error or exception encountered
    ''' </summary>
    ''' <value>HL7Exception Object</value>
    ''' <remarks>If HL7Exception.IsException is True, LastException contains Error or Exception details</remarks>
    ReadOnly Property LastException() As HL7Exception
        Get
            Return _LastException
        End Get
    End Property

    ''' <summary>Clears the Exception Latch in the LastException Property
    ''' </summary>
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub

    ''' <summary>(Internal Use Only) Sets the latch in the LastException Property to say there was an error
    ''' </summary>
    ''' <param name="strErrorMessage">Desciption of the Exception</param>
    ''' <param name="strErrorMethod">(Optional) Method Name or identifier</param>
    ''' <param name="nErrorNumber">(optional) Number to identify specific errors</param>
    Private Sub SetException(ByVal strErrorMessage As String,
                             Optional ByVal strErrorMethod As String = "",
                             Optional ByVal nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception

        End Try
    End Sub

    Private _ParentSegment As HL7Segment
    Private _Index As Integer = 0
    ''' <summary>
    ''' This is the 1-based position of the field in its segment. The MSH special cases for fields 1
    ''' and 2 depend on it.
    ''' </summary>
    Property Index() As Integer
        Get
            Return _Index
        End Get
        Friend Set(ByVal value As Integer)
            _Index = value
        End Set
    End Property

    ''' <summary>
    ''' The outer list holds the repeats and each inner list holds the components of one repeat. An
    ''' empty outer list means an empty field. Every repeat created in this class starts with at
    ''' least one component.
    ''' </summary>
    Private _Instances As New List(Of List(Of HL7Component))
    ReadOnly Property ParentSegment() As HL7Segment
        Get
            Return _ParentSegment
        End Get
    End Property


    Public Sub New(ByVal oParentSegment As HL7Segment)
        _ParentSegment = oParentSegment
    End Sub

    ''' <summary>Removes an Instance from the Current HL7Field</summary>
    ''' <param name="Instance">The Instance Index to remove</param>
    Sub RemoveInstance(ByVal Instance As Integer)
        Dim nIndex As Integer = Instance - 1
        If nIndex >= 0 AndAlso Instance <= _Instances.Count Then
            If _Instances.Count = 1 Then
                SetException("You cannot remove the only field instance.")
                Exit Sub
            End If
            _Instances.RemoveAt(nIndex)
        End If
    End Sub

    ''' <summary>Gets or Sets the value of this field.
    ''' <para>This means you should avoid creating multi-iunstances of fields intentionally.
    ''' Instead understand the meaning of the field and how it works, and then figure out a 
    ''' way to deal with it. The Repeat filed in HL7 when multi-element is the least efficient
    ''' of all ways that this is handled. Most often, you create a new field or a new segment
    ''' to hold the values that the HL7 author intended to repeat.</para>
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks>You can assign a value as a delimited string to this field, and this value 
    ''' will be automatically split out into the correct instanmces and component
    ''' value overriding any</remarks>
    Default Property InstanceValue(ByVal Instance As Integer) As String
        Get
            'This does not respect FIELD TYPES.  Note this object does not make any assumptions
            'about the data in the segment.  Formatting should be done elsewhere.
            'RULE:  APPEND TO THE LAST CHARACTER
            'Note: Must be in numerical order, otherwise the connet and disconnect values
            'become displaced in the string and protocol has deas meaning. 

            If _Instances.Count = 0 Then
                'Field is empty
                Return ""
            End If
            ' Instance is 1-based. A value of 0 or less, or past the last repeat, returns ""
            ' without latching an error.
            Dim nInstance As Integer = Instance - 1
            If nInstance < 0 Then Return ""

            If _Instances.Count < Instance Then
                Return ""
            End If

            With _Instances(nInstance)
                Dim strValues(.Count - 1) As String
                Dim lngIndex As Integer
                For lngIndex = 0 To .Count - 1
                    strValues(lngIndex) = .Item(lngIndex).Value
                Next

                Dim strComponentDelimeter As String = ParentSegment.ParentMessage.ComponentDelimiter
                ' Unlike Value, trailing empty components are kept here, so components A, "", ""
                ' give "A^^".
                Return Join(strValues, strComponentDelimeter)

            End With

        End Get
        Set(ByVal value As String)
            Dim nInstance As Integer = Instance - 1
            If nInstance < 0 Then Exit Property

            ' Repeats before the requested one are created with one empty component each.
            If _Instances.Count < Instance Then
                'Pad the Instance Collection until we have enough instances. This is really fast code.
                'does not cost that much for instances beyond those specified in the 2.6 version of the spec. 
                'as it is Same result, fewer lines, time.  Note, time at 2 million tests and builds was not measurable
                'even in cases of 100 repeats for a field.
                PadInstances(Instance)

            End If
            With _Instances(nInstance)
                .Clear()
                Dim iLoop As Integer

                Dim arValues As String()
                ' Only the component delimiter is split here. A repeat delimiter in value stays
                ' inside a component instead of creating repeats, and each component splits its
                ' own subcomponents.
                arValues = Split(value, ParentSegment.ParentMessage.ComponentDelimiter)
                For iLoop = 0 To UBound(arValues)
                    Dim otest As New HL7Component(Me)
                    otest.Value = arValues(iLoop)
                    .Add(otest)
                Next
                ' This keeps at least one component in the instance whatever Split returns.
                If .Count = 0 Then
                    .Add(New HL7Component(Me))
                End If
            End With
        End Set
    End Property

    ''' <summary>Gets or sets the value of the Field as a whole.  Does not respect repeat values.
    ''' If you assign a value which contains the RepeatDelimiter value, it will be interpreted by 
    ''' this property and the value will be split into instances of the field according to the repeat
    ''' delimiter.</summary>
    ''' <value>a field value containing 1 or more instances</value>
    ''' <returns>Text containing the fields and instances</returns>
    ''' <remarks>to get the value of a specific instance, or component, use the individual properties
    ''' of this class: InstanceValue and ComponentValue respectively.</remarks>
    Property Value() As String
        Get
            ' MSH-1 and MSH-2 have no stored data. Their text always comes from the message
            ' delimiters, and setters for them are ignored.
            If _ParentSegment.SegmentName = "MSH" Then
                Select Case Me.Index
                    Case 1
                        Return _ParentSegment.ParentMessage.FieldDelimiter
                    Case 2
                        Return _ParentSegment.ParentMessage.GetEncodingCharacters
                End Select
            End If
            If _Instances.Count = 0 Then
                'Field is empty
                Return ""
            End If

            Dim i1 As Integer
            Dim strComponentDelimeter As String = ParentSegment.ParentMessage.ComponentDelimiter
            Dim strRepeatDelimiter As String = ParentSegment.ParentMessage.RepeatDelimiter
            Dim arValues(_Instances.Count - 1) As String
            'Loop through all instances
            For i1 = 0 To _Instances.Count - 1

                With _Instances(i1)
                    If .Count = 0 Then
                        arValues(i1) = ""
                    Else
                        Dim i2 As Integer
                        'Assign the components to a Collection so we can join them
                        Dim arComponents(.Count - 1) As String
                        For i2 = 0 To .Count - 1
                            arComponents(i2) = .Item(i2).Value
                        Next
                        arValues(i1) = Join(arComponents, strComponentDelimeter)
                        ' Trailing empty components are dropped for each repeat, so "A^B^^" reads
                        ' back as "A^B". Empty repeats keep their repeat delimiters, so repeats
                        ' "A" and "" read as "A~".
                        arValues(i1) = arValues(i1).TrimEnd(strComponentDelimeter.ToCharArray)

                    End If

                End With
            Next
            Return Join(arValues, strRepeatDelimiter)

        End Get
        Set(ByVal value As String)
            SetFieldValue(value)

        End Set
    End Property

    ''' <summary>Pads the instance collection to a predetermined number of instances</summary>
    ''' <param name="MaxInstances">The number of repeats desired for this field</param>
    ''' <returns>True for Success, False for failure</returns>
    Public Function PadInstances(ByVal MaxInstances As Integer) As Boolean
        Try
            'Pad the Instance Collection until we have enough instances. This is really fast code.
            'does not cost that much for instances beyond those specified in the 2.6 version of the spec.   
            'As it is, Same result fewer lines, time.  Note, time at 2 million tests and builds was not measurable
            'even in cases of 100 repeats for a field.
            With _Instances
                ' Adds repeats with one empty component until there are MaxInstances; from 1
                ' repeat, padding to 3 adds two. The callers in this class call it only when the
                ' field has fewer repeats than requested.
                Do Until .Count >= MaxInstances
                    Dim oComponentCollection As New List(Of HL7Component)
                    Dim oComponent As New HL7Component(Me)
                    oComponentCollection.Add(oComponent)
                    .Add(oComponentCollection)
                    If .Count >= MaxInstances Then Exit Do
                Loop
            End With
            Return True
        Catch ex As Exception
            SetException(ex.Message, "PadInstances()", 77645)

            Return False
        End Try

    End Function

    Property ComponentValue(ByVal ComponentNumber As Integer, Optional ByVal Instance As Integer = 1) As String
        'This does not respect FIELD TYPES.  Note this object does not make any assumptions
        'about the data in the segment.  Formatting should be done elsewhere. 
        Get
            ' For MSH-1 and MSH-2 the delimiter text is returned whatever component or instance is
            ' asked for.
            If Me._ParentSegment.SegmentName = "MSH" Then
                'MSH is a special condition
                Select Case Me.Index
                    Case 1
                        'MSH(1)  
                        Return Me._ParentSegment.ParentMessage.FieldDelimiter
                    Case 2
                        'MSH(2) - Encoding characters are a problem because they are two characters
                        'no parsers could see them as two indivudual parts 
                        Return Me._ParentSegment.ParentMessage.GetEncodingCharacters
                    Case Else
                        'Normal status for fields > 2
                End Select

            End If
            Dim nInstance As Integer = Instance - 1
            Dim nComponentIndex As Integer = ComponentNumber - 1
            With _Instances
                ' Both numbers are 1-based. Anything out of range returns "" and latches nothing.
                If nInstance < 0 Or Instance > .Count Then
                    Return ""
                Else
                    With .Item(nInstance)
                        If nComponentIndex < 0 Or ComponentNumber > .Count Then
                            Return ""
                        End If
                        Return .Item(nComponentIndex).Value
                    End With
                End If
            End With
        End Get
        Set(ByVal value As String)
            ' MSH-1 and MSH-2 cannot be written through components.
            If Me._ParentSegment.SegmentName = "MSH" AndAlso Me.Index < 3 Then Exit Property
            'This does not respect FIELD TYPES.  Note this object does not make any assumptions
            'about the data in the segment.  Formatting should be done elsewhere. 
            Dim nInstance As Integer = Instance - 1
            Dim nComponentIndex As Integer = ComponentNumber - 1
            With _Instances
                ' Missing repeats and components are created. Writing component 3 of repeat 2 in
                ' an empty field leaves repeat 1 with one empty component and repeat 2 with three
                ' components.
                If nInstance < 0 Or nComponentIndex < 0 Then Exit Property
                If Instance > .Count Then
                    PadInstances(Instance)
                End If

                With .Item(nInstance)
                    If .Count < ComponentNumber Then
                        Do While .Count < ComponentNumber
                            Dim oComponentt As New HL7Component(Me)
                            .Add(oComponentt)
                            If .Count = ComponentNumber Then Exit Do
                        Loop
                    End If
                    .Item(nComponentIndex).Value = value
                End With
            End With
        End Set
    End Property

    ReadOnly Property ComponentCount(Optional ByVal Instance As Integer = 1)
        Get
            'If no record, return 0
            Dim nInstanceIndex As Integer = Instance - 1
            ' Instances that are 0 or less or past the last repeat count as having no components.
            If nInstanceIndex < 0 Or nInstanceIndex >= _Instances.Count Then Return 0
            With _Instances
                Return _Instances.Item(nInstanceIndex).Count

            End With

        End Get
    End Property

    Public ReadOnly Property IsEmpty() As Boolean
        Get
            ' Only a field with no repeats at all is empty. One repeat holding a single empty
            ' component counts as not empty.
            If _Instances.Count = 0 Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' <para>This is the PRIMARY method by which HL7 Component Values are read or set for any message</para>
    ''' </summary>
    ''' <param name="ComponentNumber">Sequential number of the component in a field.
    ''' first Component = 1</param>
    ''' <param name="Instance">(Optional, Default=1) If the segment is a Repeat Field, what instance to retrieve
    ''' </param>
    ''' <param name="blnPadIfNotPresent">(Optional, Default=True) If True, the property will automatically create the needed
    ''' instances and components in a field to return the expected values. Use False only when checking for the 
    ''' presence of data.</param>
    ''' <value>New component value for the specified instance of the field</value>
    ''' <returns> 
    ''' <para>Returns the Value of the requested component as a String.</para>
    ''' </returns>
    ''' <remarks>Revision 1.06, added the optional parameter of blnPadIfNotPresent. 
    ''' <para>When set to True (by default) this method will cause the instance and/or fields to be created 
    ''' automatically if they are not already present. When set to False it just retrurns an error. </para>
    ''' <para>This feature was added to allow calls to this object to prevent unnessary creation of 
    ''' empty fields and components using a false value in easy to use code.</para>
    ''' </remarks>
    Public Property Component(ByVal ComponentNumber As Integer, Optional ByVal Instance As Integer = 1, Optional ByVal blnPadIfNotPresent As Boolean = True) As HL7Component
        Get
            'publicly available Get method
            'This does not respect FIELD TYPES.  Note this object does not make any assumptions
            'about the data in the segment.  Formatting should be done elsewhere. 
            Dim nInstanceIndex As Integer = Instance - 1
            ' A ComponentNumber below 1 always fails, even with padding on.
            Dim nComponentIndex As Integer = ComponentNumber - 1
            If nComponentIndex < 0 Then
                SetException("Invalid ComponentNumber [" & ComponentNumber.ToString & "]", "GetComponent", 4300981)
                Return Nothing
            End If
            With _Instances
                '_instances is a list of list(of HL7Components). 
                'get the list of the component object for the requested repeated instance. 
                Dim oComponents As List(Of HL7Component)
                If blnPadIfNotPresent Then
                    ' With padding on, Instance must be 1 or more. For 0 or less this loop adds
                    ' nothing, and the Item call below then throws instead of latching an error.
                    If Instance > .Count Then
                        'Need to add an instance first
                        Do While Instance > .Count
                            Dim oComponentCollection As New List(Of HL7Component)
                            Dim oLocalComponent As New HL7Component(Me)
                            oComponentCollection.Add(oLocalComponent)
                            _Instances.Add(oComponentCollection)
                        Loop
                    End If

                Else
                    ' Without padding nothing is created. A missing repeat latches an error and
                    ' returns Nothing.
                    If nInstanceIndex < 0 Or Instance > .Count Then
                        'Version 1.05 - makes error message more localized to problem report.
                        SetException("Repeating instance #" & Instance.ToString & " does not exist In Field#" & Me.Index.ToString)
                        Return Nothing
                    End If


                End If
                oComponents = .Item(nInstanceIndex)
                If blnPadIfNotPresent Then
                    'Add components to the specified instance as needed
                    If oComponents.Count < ComponentNumber Then
                        Do While oComponents.Count < ComponentNumber
                            Dim oComponent As New HL7Component(Me)

                            oComponents.Add(oComponent)
                            If oComponents.Count = ComponentNumber Then Exit Do
                        Loop
                    End If

                End If
                'get the pointer to the component object from the instance list object

                If nComponentIndex < 0 Or ComponentNumber > oComponents.Count Then
                    SetException("Component #" & ComponentNumber.ToString & " does Not exist In instance #" & Instance.ToString & " Of Field#" & Me.Index.ToString)
                    Return Nothing
                Else
                    Return oComponents.Item(nComponentIndex)
                End If
            End With
        End Get
        Friend Set(ByVal value As HL7Component)
            'no Set value allowed
        End Set
    End Property


    Private Sub SetFieldValue(ByVal strFieldValue As String)
        Try
            If _ParentSegment.SegmentName = "MSH" AndAlso Me.Index < 3 Then Exit Sub

            ' Old repeats are dropped before parsing. An empty string leaves zero repeats, so
            ' IsEmpty becomes True.
            _Instances.Clear()
            If Len(strFieldValue) = 0 Then Exit Sub
            'add instance condition
            Dim strComponentDelimeter As String = ParentSegment.ParentMessage.ComponentDelimiter
            Dim strRepeatDelimiter As String = ParentSegment.ParentMessage.RepeatDelimiter
            'Parse the repeating fields
            Dim arInstances() As String 'Declare an array to hold the repeating segments.
            Dim nInstanceIndex As Integer
            ' Repeats are split before components because each repeat holds its own components.
            ' "A^B~C" gives repeat 1 with A and B, and repeat 2 with C.
            arInstances = Split(strFieldValue, strRepeatDelimiter)
            For nInstanceIndex = 0 To UBound(arInstances)
                Dim arComponents() As String
                arComponents = Split(arInstances(nInstanceIndex), strComponentDelimeter)
                If UBound(arComponents) >= 0 Then
                    'Parse the components within this value
                    Dim oComponents As New List(Of HL7Component)

                    Dim iloop As Integer
                    For iloop = 0 To UBound(arComponents)
                        Dim COM As New HL7Component(Me)
                        COM.Value = arComponents(iloop)
                        oComponents.Add(COM)
                    Next
                    _Instances.Add(oComponents)
                End If
            Next


        Catch ex As Exception
            ' Parse failures are latched, not thrown. Repeats parsed before the failure remain in
            ' the field.
            SetException(ex.Message, "SetFieldValue()", 665342)
        End Try
    End Sub

    ReadOnly Property FieldInstances() As Integer
        Get
            Return _Instances.Count
        End Get
    End Property

    ReadOnly Property FieldRepeats() As Boolean
        Get
            If _Instances.Count > 1 Then Return True
            Return False

        End Get
    End Property

    Property FieldValue(ByVal nComponentNumber As Integer, _
                        Optional ByVal nRepeatInstance As Integer = 1) As String
        Get
            Dim nInstance As Integer = nRepeatInstance - 1
            Dim nListComponent As Integer = nComponentNumber - 1

            Return ""
        End Get
        Set(ByVal value As String)
            Dim nInstance As Integer = nRepeatInstance - 1
            Dim nListComponent As Integer = nComponentNumber - 1
        End Set
    End Property

End Class
''' <summary>HL7Component contains the smallest reasonable amount of indivisible data considered
''' relevant for business purposes.  As such, values in and out are treated as STRINGS.
''' </summary>
Public Class HL7Component
    Private _LastException As New HL7Exception
    ''' <summary>Gets an HL7Exception object containing the details of the last 
    ''' error or exception encountered
    ''' </summary>
    ''' <value>HL7Exception Object</value>
    ''' <remarks>If HL7Exception.IsException is True, LastException contains Error or Exception details</remarks>
    ReadOnly Property LastException() As HL7Exception
        Get
            Return _LastException
        End Get
    End Property

    ''' <summary>Clears the Exception Latch in the LastException Property
    ''' </summary>
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub

    ''' <summary>(Internal Use Only) Sets the latch in the LastException Property to say there was an error
    ''' </summary>
    ''' <param name="strErrorMessage">Desciption of the Exception</param>
    ''' <param name="strErrorMethod">(Optional) Method Name or identifier</param>
    ''' <param name="nErrorNumber">(optional) Number to identify specific errors</param>
    Private Sub SetException(ByVal strErrorMessage As String,
                             Optional ByVal strErrorMethod As String = "",
                             Optional ByVal nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception

        End Try
    End Sub

    Sub New(ByVal oParentField As HL7Field)
        _ParentField = oParentField
    End Sub

    ReadOnly Property NumberOfSubComponents() As Integer
        Get
            Return _ComponentValues.Count
        End Get
    End Property

    Private _ParentField As HL7Field
    ReadOnly Property ParentField() As HL7Field
        Get
            Return _ParentField
        End Get
    End Property

    ''' <summary>
    ''' The subcomponents of this component, in order. An empty list means an empty component.
    ''' </summary>
    Private _ComponentValues As New List(Of String)

    ''' <remarks>v 1.28
    '''</remarks>
    ReadOnly Property NumericValue As HL7NumberConverter
        Get
            ' Converts only the first subcomponent, not the whole joined value.
            Return SubComponentNumericValue(1)
        End Get

    End Property
    ReadOnly Property DateValue As HL7DateConverter
        Get
            Return SubComponentDateValue(1)
        End Get
    End Property
    ''' <summary>Represents the Contents of an HL7 Component.
    ''' </summary>
    ''' <value>a string value containing an abstract value representing business data. Typically Alpha-Numeric
    ''' characters, but not always.  Most often represents information about something or someone.  Also
    ''' represents time.  Only the receiving party will understand the value. This property is not to be 
    ''' confused with the component value within a specific field or instance of a field.</value>
    ''' <returns>Returns the value of the component as a string. In most business cases the value can be 
    ''' converted to most any known data type to include numbers, dates, times, text, currency, etc. 
    ''' <para>If the value cannont be converted, no error is thrown and a zero value is returned. 
    ''' This provides for the fact that the sender could send malformed data. This way an EXCEPTION does not 
    ''' cause a break in the business logic.</para>
    ''' </returns>
    Public Property Value() As String
        Get
            ' As in the field, MSH-1 and MSH-2 read the message delimiters instead of stored
            ' values.
            If _ParentField.ParentSegment.SegmentName = "MSH" Then
                Select Case Me._ParentField.Index
                    Case 1
                        Return _ParentField.ParentSegment.ParentMessage.FieldDelimiter
                    Case 2
                        Return _ParentField.ParentSegment.ParentMessage.GetEncodingCharacters
                End Select
            End If

            If _ComponentValues.Count = 0 Then
                'Component is empty
                Return ""
            ElseIf _ComponentValues.Count = 1 Then
                ' A single subcomponent is returned as is, with no delimiter.
                Return _ComponentValues.Item(0)
            End If

            Dim strSubComponentDelimeter As String =
                ParentField.ParentSegment.ParentMessage.SubComponentDelimiter
            ' With "&" as the subcomponent delimiter, subcomponents A and B give "A&B". The
            ' delimiter is read from the message on each call.
            Return Join(_ComponentValues.ToArray, strSubComponentDelimeter)

        End Get
        Set(ByVal value As String)
            If _ParentField.ParentSegment.SegmentName = "MSH" AndAlso Me._ParentField.Index < 3 Then Exit Property

            'This does not respect FIELD TYPES.  Note this object does not make any assumptions
            'about the data in the segment.  Formatting should be done elsewhere. 
            _ComponentValues.Clear()
            ' Setting replaces all subcomponents, and "" leaves none.
            If Len(value) = 0 Then
                'Component is empty
                Exit Property
            End If


            Dim arValues() As String
            Dim strSubComponentDelimeter As String =
                ParentField.ParentSegment.ParentMessage.SubComponentDelimiter

            arValues = Split(value, strSubComponentDelimeter)

            If UBound(arValues) > -1 Then
                Dim lngIndex As Integer
                For lngIndex = 0 To UBound(arValues)
                    _ComponentValues.Add(arValues(lngIndex))
                Next

            End If
        End Set
    End Property

    ''' <summary>Represents the Contents of an HL7 Component.
    ''' </summary>
    ''' <value>a string value containing an abstract value representing business data. Typically Alpha-Numeric</value>
    ''' <returns>Returns the value of the component as a string. In most business cases the value can be 
    ''' converted to most any known data type to include numbers, dates, times, text, currency, etc. 
    ''' <remarks>If the value cannont be converted, no error is thrown and a zero value is returned. 
    ''' This provides for the fact that the sender could send malformed data. This way an EXCEPTION does not 
    ''' cause a break in the business logic.</remarks>
    ''' </returns>
    ''' <remarks>Not a default property (its only parameter is optional); read it by name, as Segment.Field(3).Instance(1) is read
    ''' <para>Also used for SubComponentCount, SubComponentValue and SubComponentValue Indexed values such
    ''' as Field.Component(ComponentNumber, InstanceNumber).SubComponentValue(3)</para></remarks>
    Public ReadOnly Property SubComponentNumericValue(Optional ByVal nSubComponentIndex As Integer = 1) As HL7NumberConverter
        Get
            Dim result As New HL7NumberConverter
            Dim index As Integer = nSubComponentIndex - 1
            ' Index 0 or less converts the whole Value, including the joined subcomponents.
            If index < 0 Then
                result.Convert(Value)
                Return result
            End If

            ' Past the last subcomponent, the converter is returned without Convert having been
            ' called.
            If _ComponentValues.Count >= nSubComponentIndex Then
                result.Convert(_ComponentValues(index))
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property SubComponentDateValue(Optional ByVal nSubComponentIndex As Integer = 1) As HL7DateConverter
        Get
            Dim result As New HL7DateConverter
            Dim index As Integer = nSubComponentIndex - 1
            If index < 0 Then
                result.ConvertToDate(Value)
                Return result
            End If

            If _ComponentValues.Count >= nSubComponentIndex Then
                result.ConvertToDate(_ComponentValues(index))
            End If
            Return result
        End Get
    End Property

    Public Property SubComponentValue(Optional ByVal nSubComponentIndex As Integer = 1) As String
        Get
            Dim index As Integer = nSubComponentIndex - 1
            ' Index 0 or less reads the whole Value, and an index past the end returns "".
            If index < 0 Then
                Return Value
            End If

            If _ComponentValues.Count >= nSubComponentIndex Then
                Return _ComponentValues(index)
            End If
            Return ""
        End Get
        Set(ByVal value As String)

            'This does not respect FIELD TYPES.  Note this object does not make any assumptions
            'about the data in the segment.  Formatting should be done elsewhere. 
            Dim index As Integer = nSubComponentIndex - 1

            'v1.1 12/12/2013 added empty instance property which makes all values empty in an instance
            If Len(value) = 0 Then
                ' An empty value with index 0 or less empties the component. With an index in
                ' range it blanks that slot and keeps the count. Past the end it changes nothing.
                If index < 0 Then
                    'make it empty and be done
                    _ComponentValues.Clear()
                    Exit Property
                End If
                If _ComponentValues.Count >= nSubComponentIndex Then
                    _ComponentValues.Item(index) = ""
                End If
            Else
                ' A non-empty value with index 0 or less replaces the whole component and is split
                ' on the subcomponent delimiter.
                If index < 0 Then
                    'Force Add first component
                    Me.Value = value
                    Exit Property
                End If
                ' A single subcomponent cannot hold the subcomponent delimiter. Unlike the other
                ' setters in these classes, this one records the error and then throws.
                If InStr(value, ParentField.ParentSegment.ParentMessage.SubComponentDelimiter) > 0 Then
                    SetException("Invalid Property value. Data contains SubComponentDelimiter", "Set.ComponentValue()", 665289)
                    Throw New System.Exception(LastException.ExceptionMessage)
                End If


                'During debugging and exception generating. Add some padding to the component value set command
                If _ComponentValues.Count < nSubComponentIndex Then
                    ' Missing slots are filled with "" so the value lands at its own position.
                    ' With one subcomponent, setting index 3 adds slots 2 and 3 as "" and then
                    ' writes slot 3.
                    Do While _ComponentValues.Count < nSubComponentIndex
                        _ComponentValues.Add("")
                    Loop
                End If
                'end of pad method

                _ComponentValues.Item(index) = value
            End If
        End Set
    End Property
End Class
#Region "Collections"

#End Region
