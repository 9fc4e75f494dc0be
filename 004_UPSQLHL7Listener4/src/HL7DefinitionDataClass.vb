' Loads an HL7 vendor definition from a file or an XML string into a DataSet, checks that the
' required tables are present, and reads the vendor name, delimiters and message framing
' characters from the first vendor row. It pushes those characters into an HL7 controller, then
' builds sorted caches of data types and segments, in that order. OpenVendorFromFile reads the
' file and hands its XML to OpenVendorFromXML, which starts with Clear and calls Clear again on
' every failure path, so a failed open leaves the object closed. The DataSet, the open-mode flag
' and the two sorted lists are shared state that Clear resets together. A one-row CHANGESMADE
' table, added on demand, holds the created and last-modified stamps, and SaveHL7Definition writes
' the whole DataSet back to disk with its schema.
Imports UPSQLHL7Listener4.ModLicenseSupport

Imports System.IO
Imports System.Xml
Imports UPSQLHL7Listener4.ModDatabase
Imports UPSQLHL7Listener4.ModStringsAndThings
Imports UltraPortHL7FW462

''' <summary>
''' Public methods do not throw for expected failures. They return False, Nothing or a fallback
''' value and record the details through SetException, so callers should read LastError after a
''' failed call.
''' </summary>
Public Class HL7DefinitionDataClass

    ''' <summary>
    ''' enClosed means no definition is usable. The other two values record whether the last
    ''' successful open came from a file or from raw XML, and IsLoaded tests only for "not closed".
    ''' </summary>
    Public Enum DefinitionOpenMode
        enClosed = 0
        enFile = 1
        enXML = 2
    End Enum
    Public Property LastException As New HL7Exception
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Any exception raised while recording the error is swallowed, so this can be called from
    ''' inside Catch blocks without raising a second exception.
    ''' </summary>
    Private Sub SetException(strErrorMessage As String, Optional strErrorMethod As String = "", Optional nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub
    Public ReadOnly Property LastError As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property
    ''' <summary>
    ''' Exact key lookup in the sorted list. Data-type keys are stored as read from the HL7Type
    ''' column, with no case change, so the name must match that spelling.
    ''' </summary>
    Public Function IsDataType(strDataTypeName As String) As Boolean
        If AllDataTypes.IndexOfKey(strDataTypeName) < 0 Then
            Return False
        End If
        Return True
    End Function
    Public Function IsLoaded() As Boolean
        Return (_OpenMode <> DefinitionOpenMode.enClosed)
    End Function
    ''' <summary>
    ''' Because GetDataType substitutes "ST" for unknown names, an unknown name normally gets ST's
    ''' description. The fixed text appears only when ST is also missing or the lookup throws.
    ''' </summary>
    Public Function GetDataTypeDescription(strDataTypeName As String) As String
        Try
            Dim x = GetDataType(strDataTypeName)
            If IsNothing(x) Then
                Return "Undefined string data."
            End If
            Return x.Description
        Catch
            Return "Undefined string data."
        End Try
    End Function
    ''' <summary>
    ''' An unknown name resolves to the "ST" definition when one exists, so callers get a generic
    ''' string type instead of Nothing. Nothing is returned only when ST is not defined either.
    ''' </summary>
    Public Function GetDataType(strDataTypeName As String) As HL7DataTypeDef
        If Not IsDataType(strDataTypeName) Then
            If IsDataType("ST") Then
                Return AllDataTypes.Item("ST")
            End If
            Return Nothing
        End If
        Return AllDataTypes.Item(strDataTypeName)
    End Function

    ''' <summary>
    ''' Builds a new list in key order, since SortedList keeps its keys sorted. The list is new, but
    ''' its items are the same cached segment objects. Returns Nothing if the copy throws.
    ''' </summary>
    Public Function GetAllSegments() As List(Of HL7DataSegmentDef)
        Try
            Dim x As New List(Of HL7DataSegmentDef)
            With AllSegments
                Dim j As Integer
                For j = 0 To .Keys.Count - 1
                    x.Add(.Item(.Keys(j)))
                Next
            End With
            Return x
        Catch ex As Exception
            SetException(ex.Message, "GetAllSegments()", 443200)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same as GetAllSegments but for data types. The result is in sorted HL7Type order and
    ''' includes the "*" entry that LoadAllDataTypes adds.
    ''' </summary>
    Public Function GetAllDataTypes() As List(Of HL7DataTypeDef)
        Try
            Dim x As New List(Of HL7DataTypeDef)
            With AllDataTypes
                Dim j As Integer
                For j = 0 To .Keys.Count - 1
                    x.Add(.Item(.Keys(j)))
                Next
            End With
            Return x
        Catch ex As Exception
            SetException(ex.Message, "GetAllDataTypes()", 443200)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the data-type cache from HL7_DATATYPEDEFINITIONS. Each definition's Fill receives
    ''' this instance, so the DataSet must already be populated. A repeated HL7Type value makes
    ''' SortedList.Add throw, and the catch then clears the entire definition, not only the types.
    ''' </summary>
    Public Function LoadAllDataTypes() As Boolean
        Try
            ' The cache is emptied first so that reloading does not hit duplicate-key errors from
            ' the previous load.
            AllDataTypes.Clear()
            Dim dv As DataView = Me.InternalTable("HL7_DATATYPEDEFINITIONS").DefaultView
            With dv
                ' Setting Sort on the table's DefaultView changes that shared view for any later
                ' reader of DefaultView on this table.
                .Sort = "HL7Type"
                Dim j As Integer
                For j = 0 To .Count - 1
                    Dim hl7Data = New HL7DataTypeDef With {
                    .DataTypeName = StringFromDB(dv.Item(j).Item("HL7Type")),
                    .Record_ID = CInt(IntFromDB(dv.Item(j).Item("Record_ID"), 0)),
                    .ItemGUID = StringFromDB(dv.Item(j).Item("ItemGUID")),
                    .BaseType = StringFromDB(dv.Item(j).Item("BaseType")),
                    .Notes = StringFromDB(dv.Item(j).Item("Notes")),
                    .Description = StringFromDB(dv.Item(j).Item("Description")),
                    .Category = StringFromDB(dv.Item(j).Item("BaseType"))
                }
                    hl7Data.Fill(Me)
                    AllDataTypes.Add(hl7Data.DataTypeName, hl7Data)
                Next
            End With
            ' Adds a "*" wildcard type built on ST when the definition does not supply one, so
            ' lookups for "*" always find an entry after a successful load.
            If Not IsDataType("*") Then
                Dim splat As New HL7DataTypeDef With {
                .DataTypeName = "*",
                .Record_ID = 0,
                .ItemGUID = "",
                .BaseType = "ST",
                .Notes = "",
                .Description = "",
                .Category = "NA"
            }
                splat.Fill(Me)
                AllDataTypes.Add(splat.DataTypeName, splat)
            End If
            Return True
        Catch ex As Exception
            ' Failure here wipes the whole definition and resets the open mode to closed.
            SetException(ex.Message, "LoadAllDataTypes()", 500333)
            Clear()
            Return False
        End Try
    End Function
    Public ReadOnly Property OpenMode As DefinitionOpenMode
        Get
            Return _OpenMode
        End Get
    End Property
    Public Property DefinitionFileName As String = ""
    Public ReadOnly Property VendorFullName As String
        Get
            Return "[" & VendorVersion & "] " & VendorName
        End Get
    End Property
    Public ReadOnly Property VendorName As String
        Get
            Return _VendorName
        End Get
    End Property
    Public ReadOnly Property VendorVersion As String
        Get
            Return _VendorVersion
        End Get
    End Property
    Public ReadOnly Property VendorDescription As String
        Get
            Return _VendorDescription
        End Get
    End Property

    ''' <summary>
    ''' Default property, so obj("PID") returns the description. Segment keys are stored upper-cased
    ''' in LoadAllSegments, so a lower-case name such as "pid" reports "Unknown".
    ''' </summary>
    Default Public ReadOnly Property SegmentDescription(strSegmentName As String) As String
        Get
            With AllSegments
                If .IndexOfKey(strSegmentName) < 0 Then
                    Return "Unknown"
                End If
                Return .Item(strSegmentName).Description
            End With
        End Get
    End Property
    ''' <summary>
    ''' A missing segment yields a new placeholder with IsDefined = False. It is never added to
    ''' AllSegments, so each call for an undefined name returns a different object.
    ''' </summary>
    Public ReadOnly Property SegmentDefinition(strSegmentName As String) As HL7DataSegmentDef
        Get
            'if it does not exist, then we return a blank one...
            With AllSegments
                If .IndexOfKey(strSegmentName) < 0 Then
                    Dim blankSegment = New HL7DataSegmentDef(Me, strSegmentName, "Unknown", "Segment is not defined in this HL7 definition", "", 0)
                    blankSegment.IsDefined = False
                    Return blankSegment
                End If
                Return .Item(strSegmentName)
            End With
        End Get
    End Property

    'Only call after the table has already been loaded into the main DS
    Public Function LoadAllSegments() As Boolean
        ' Builds one segment definition per HL7_SEGMENTDEFINITIONS row and gives each the
        ' element-definitions table. Appending "" turns a DBNull Description or Notes into an
        ' empty string. Segment, ItemGUID and Record_ID use plain CStr/CInt, so a null in any of
        ' them throws and the whole definition is cleared.
        Try
            Dim cnt As Integer
            AllSegments.Clear()
            Dim dv2 As DataView = Me.InternalTable("HL7_SEGMENTDEFINITIONS").DefaultView
            Dim dtElementDefs = Me.InternalTable("HL7_ELEMENTDEFINITIONS")
            With dv2
                For cnt = 0 To .Count - 1
                    Dim newDef = New HL7DataSegmentDef(Me, CStr(.Item(cnt).Item("Segment")), dtElementDefs, CStr(.Item(cnt).Item("Description") & ""), CStr(.Item(cnt).Item("Notes") & ""), CStr(.Item(cnt).Item("ItemGUID")), CInt(.Item(cnt).Item("Record_ID")))
                    ' Keys are upper-cased here, which is why the segment lookups above need
                    ' upper-case names. Two rows that differ only in case collide and fail the
                    ' load.
                    AllSegments.Add(newDef.SegmentName.ToUpper, newDef)
                Next
            End With
            Return True
        Catch ex As Exception
            SetException(ex.Message, "LoadAllSegments()", 500991)
            Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Receives the delimiter and framing settings at the end of OpenVendorFromXML. Until a
    ''' definition is opened it holds whatever defaults the controller has.
    ''' </summary>
    Friend MainHL7Controller As New UltraPortHL7Controller(ListenerEXMain.ACTIVATIONHANDLE)
    Const conAlphaNumericValues As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"

    ''' <summary>
    ''' Keeps only characters found in conAlphaNumericValues or in cExtraChrs. Mid is 1-based, so
    ''' the loop runs from 1 to Len. For example "A/b:1" becomes "Ab1". Len(Nothing) is 0, so a
    ''' Nothing input gives "". If anything throws, the input is returned unchanged.
    ''' </summary>
    Private Function _AlphaNumformat(x As String, Optional cExtraChrs As String = "") As String
        Try
            Dim intX As Integer = Len(x)
            Dim intIndex As Integer
            Dim chrX As String
            Dim sb As New Text.StringBuilder("")
            ' If() turns a Nothing extra-character string into "", so the InStr concatenation
            ' still works.
            Dim strExtraChars As String = If(cExtraChrs, "")
            For intIndex = 1 To intX
                chrX = Mid(x, intIndex, 1)
                If InStr(conAlphaNumericValues & strExtraChars, chrX) > 0 Then
                    sb.Append(chrX)
                End If
            Next
            Return sb.ToString
        Catch ex As Exception
            Return x
        End Try
    End Function

    ''' <summary>
    ''' With no filter, returns a full copy with data. With a filter, it clones the schema only and
    ''' imports the matching rows. Any exception, including a bad filter expression or a Nothing
    ''' filter (whose .Length throws), falls back to a full unfiltered copy, so the caller cannot
    ''' tell a failed filter from "all rows".
    ''' </summary>
    Public Function CloneDataTable(dtFrom As DataTable, Optional strFilter As String = "") As DataTable
        Try
            If strFilter.Length = 0 Then
                'This will clone all records in the table
                CloneDataTable = dtFrom.Copy
                Exit Function
            End If
            CloneDataTable = dtFrom.Clone
            Dim dr() As DataRow
            dr = dtFrom.Select(strFilter)

            Dim intRows As Integer = 0
            For Each oRow In dr
                CloneDataTable.ImportRow(oRow)
                intRows += 1
            Next
            ' ImportRow keeps each row's original RowState. AcceptChanges marks the imported rows
            ' Unchanged so the clone starts with no pending edits.
            If intRows > 0 Then CloneDataTable.AcceptChanges()
        Catch
            Return dtFrom.Copy
        End Try
    End Function
    ''' <summary>
    ''' Removes characters outside the alphanumeric set plus the listed punctuation, then trims. For
    ''' example "Lab/HL7:v2.5" becomes "LabHL7v2.5".
    ''' </summary>
    Friend Function FileTitleSafeString(strValue As String) As String
        Try
            Return _AlphaNumformat(strValue, " .,('$@!)-_+=^&~`").Trim
        Catch
            Return strValue
        End Try
    End Function

    ''' <summary>
    ''' Leaves the object closed. Call OpenVendorFromFile or OpenVendorFromXML before using it.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' The constructor never throws. Failures land in LastException, so check IsLoaded afterwards.
    ''' A Nothing argument makes .Length throw, and that is recorded under error number 10001.
    ''' </summary>
    Sub New(strFileOrXML As String, Optional eOpenMode As DefinitionOpenMode = DefinitionOpenMode.enFile)

        Try
            If eOpenMode = DefinitionOpenMode.enClosed Then Exit Sub
            ' Any argument shorter than four characters is rejected here, before the mode is
            ' examined, and with no method name or error number.
            If strFileOrXML.Length < 4 Then
                SetException("Invalid file name: " & strFileOrXML)
                Exit Sub
            End If
            Select Case eOpenMode
                Case DefinitionOpenMode.enClosed
                    Exit Sub
                Case DefinitionOpenMode.enFile
                    If strFileOrXML.Length < 4 Then
                        SetException("Invalid file name: " & strFileOrXML, "~Constructor", 10033)
                        Exit Sub
                    End If
                    OpenVendorFromFile(strFileOrXML)
                Case DefinitionOpenMode.enXML
                    If strFileOrXML.Length < 4 Then
                        SetException("Invalid XML: " & strFileOrXML, "~Constructor", 10033)
                        Exit Sub
                    End If
                    OpenVendorFromXML(strFileOrXML)
            End Select

        Catch ex As Exception
            SetException(ex.Message, "~Constructor", 10001)

        End Try

    End Sub

    ''' <summary>
    ''' Parses the file into an XML document, then reuses OpenVendorFromXML on its text.
    ''' </summary>
    Public Function OpenVendorFromFile(strFileName As String) As Boolean
        Try
            Dim x As HTXML = MyUtilities.NewHTXMLDocument
            If Not x.OpenFromFile(strFileName, True) Then
                Clear()
                SetException("Invalid HL7 Definition File: " & strFileName, "", 20033)
                Return False
            End If

            ' OpenVendorFromXML already clears state on its own failures, so this line just
            ' returns.
            If Not OpenVendorFromXML(x.XML) Then Return False
            ' Must come after OpenVendorFromXML, which sets the mode to enXML and blanks
            ' DefinitionFileName. Setting them here overrides both for a file-based open.
            _OpenMode = DefinitionOpenMode.enFile
            DefinitionFileName = strFileName
            Return True
        Catch ex As Exception
            SetException(ex.Message, "OpenVendorFromFile()", 20012)
            Clear()
            Return False
        End Try
    End Function
    Private MyUtilities As New UltraPortHL7Controller.HL7Utilities

    ''' <summary>
    ''' Holds every definition table. The segment and data-type caches and all InternalTable lookups
    ''' read from it.
    ''' </summary>
    Private MyMainDS As New DataSet

    ''' <summary>
    ''' Keyed by upper-cased segment name.
    ''' </summary>
    Private AllSegments As New SortedList(Of String, HL7DataSegmentDef)
    ''' <summary>
    ''' Keyed by HL7Type exactly as stored.
    ''' </summary>
    Private AllDataTypes As New SortedList(Of String, HL7DataTypeDef)

    'This is the generalbreakdown of a global hl7 definition
    Private _VendorName As String = ""
    Private _VendorVersion As String = ""
    Private _VendorDescription As String = ""

    ''' <summary>
    ''' Starting delimiters. Clear does not reset these, so they stay in effect until a definition
    ''' overrides them.
    ''' </summary>
    Private _FieldDelimiter As String = "|"
    Private _ComponentDelimiter As String = "^"
    Private _RepeatDelimiter As String = "~"
    Private _SubComponentDelimiter As String = "&"
    Private _EscapeDelimiter As String = "\"
    ''' <summary>
    ''' Chr receives a string here. VB's implicit conversion parses the &amp;H prefix as
    ''' hexadecimal, which is the same mechanism the extended-character parsing below relies on.
    ''' </summary>
    Private _BOM As String = Chr("&H0B")  'mllp wrapper start 
    Private _EOM As String = Chr("&H1C") & Chr("&H0D") 'mllp wrapper end 
    ''' <summary>
    ''' Passed to the controller as its SegmentDelimiter in OpenVendorFromXML.
    ''' </summary>
    Private _SOM As String = Chr("&H0D")  'this is how we break up a multiple message packet

    Private _VendorID As String = ""

    Public Property FieldDelimiter As String
        Get
            Return _FieldDelimiter
        End Get
        Set(value As String)
            _FieldDelimiter = value
        End Set
    End Property
    Public Property ComponentDelimiter As String
        Get
            Return _ComponentDelimiter
        End Get
        Set(value As String)
            _ComponentDelimiter = value
        End Set
    End Property
    Public Property RepeatDelimiter As String
        Get
            Return _RepeatDelimiter
        End Get
        Set(value As String)
            _RepeatDelimiter = value
        End Set
    End Property
    Public Property SubComponentDelimiter As String
        Get
            Return _SubComponentDelimiter
        End Get
        Set(value As String)
            _SubComponentDelimiter = value
        End Set
    End Property
    Public Property EscapeDelimiter As String
        Get
            Return _EscapeDelimiter
        End Get
        Set(value As String)
            _EscapeDelimiter = value
        End Set
    End Property
    Public Property BOM As String
        Get
            Return _BOM
        End Get
        Set(value As String)
            _BOM = value
        End Set
    End Property
    Public Property EOM As String
        Get
            Return _EOM
        End Get
        Set(value As String)
            _EOM = value
        End Set
    End Property
    Public Property SOM As String
        Get
            Return _SOM
        End Get
        Set(value As String)
            _SOM = value
        End Set
    End Property
    Public Property VendorID As String
        Get
            Return _VendorID
        End Get
        Set(value As String)
            _VendorID = value
        End Set
    End Property
    ''' <summary>
    ''' Order is component, repeat, escape, subcomponent, so the default delimiters read back as
    ''' "^~\&amp;". The setter silently ignores any value whose length is not exactly 4 and leaves
    ''' all four delimiters unchanged.
    ''' </summary>
    Public Property EncodingCharacters As String
        Get
            Return ComponentDelimiter & RepeatDelimiter & EscapeDelimiter & SubComponentDelimiter
        End Get
        Set(value As String)
            If value.Length <> 4 Then Return
            ComponentDelimiter = Mid(value, 1, 1)
            RepeatDelimiter = Mid(value, 2, 1)
            EscapeDelimiter = Mid(value, 3, 1)
            SubComponentDelimiter = Mid(value, 4, 1)
        End Set
    End Property
    ''' <summary>
    ''' Serialises MyMainDS only when a definition is open. Otherwise, or on any error, it returns
    ''' an empty string.
    ''' </summary>
    Public ReadOnly Property XMLValue As Object
        Get
            Try
                If Me.IsLoaded Then Return DataSetToXML(MyMainDS)
                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Order matters here: clear, parse, copy, validate, read the vendor row, set delimiters and
    ''' framing, push them to the controller, load data types, then load segments. The mode is set
    ''' to enXML only after every step succeeds.
    ''' </summary>
    Public Function OpenVendorFromXML(strXML As String) As Boolean
        Try
            Dim drvVendor As DataRowView
            Dim strExtendedChars As String

            ' Resets the DataSet, the caches and the mode, so a failed open never leaves parts of
            ' a previous definition in the caches.
            Clear()
            Dim myDS = XMLToDataSet(strXML)
            If IsNothing(myDS) Then
                SetException("Invalid XML", "OpenVendorFromXML()", 20013)
                Return False
            End If

            ' Works on a copy, so later changes to the loaded definition do not touch the DataSet
            ' returned by the parser.
            MyMainDS = myDS.Copy


            ' The validation error is copied out, the state is cleared, and the error is set
            ' again, so the caller still sees the specific message, method and number from
            ' validation.
            If Not ValidateMyDataSet() Then
                Dim le = New UltraPortHL7FW462.HL7Exception
                le.SetException(LastException)
                Clear()
                SetException(le.ExceptionMessage, le.ExceptionMethod, le.ExceptionNumber)
                Return False
            End If

            ' Only the first vendor row is used. An empty HL7_VENDORS table throws here and the
            ' open fails.
            drvVendor = Me.InternalTable("HL7_VENDORS").DefaultView.Item(0)

            ' CStr on DBNull throws, so every one of these vendor columns must be non-null for the
            ' open to succeed.
            strExtendedChars = CStr(drvVendor.Item("ExtendedChars"))
            _VendorName = CStr(drvVendor.Item("Vendor"))
            _VendorVersion = CStr(drvVendor.Item("Version"))
            _VendorDescription = CStr(drvVendor.Item("Description"))
            FieldDelimiter = CStr(drvVendor.Item("FieldSeparator"))
            ' If EncodingChars is not exactly four characters, the setter ignores it. Because
            ' Clear does not reset delimiters, whatever delimiters the object already had remain.
            EncodingCharacters = CStr(drvVendor.Item("EncodingChars"))

            'Field 7 Extended stuff
            If (strExtendedChars.Length > 0) Then
                ' ExtendedChars needs at least three "|"-separated groups, for BOM, EOM and SOM in
                ' that order. Each group is a comma-separated list of hex codes, each converted by
                ' Chr. For example "41|42,43|44" gives BOM "A", EOM "BC" and SOM "D". With fewer
                ' than three groups the current framing is kept.
                Dim epsSplat() As String = Split(strExtendedChars, "|")
                If UBound(epsSplat) >= 2 Then
                    Dim epsSplat2() As String


                    epsSplat2 = Split(epsSplat(0), ",")
                    BOM = ""
                    Dim i As Integer
                    For i = 0 To UBound(epsSplat2)
                        ' Each code must be valid hex, or the conversion throws and the entire
                        ' open fails.
                        BOM = BOM & Chr("&H" & epsSplat2(i))
                    Next
                    epsSplat2 = Split(epsSplat(1), ",")
                    EOM = ""
                    For i = 0 To UBound(epsSplat2)
                        EOM = EOM & Chr("&H" & epsSplat2(i))
                    Next
                    epsSplat2 = Split(epsSplat(2), ",")
                    SOM = ""
                    For i = 0 To UBound(epsSplat2)
                        SOM = SOM & Chr("&H" & epsSplat2(i))
                    Next
                End If
            End If

            ' Runs after the extended-character parsing so that the controller receives the final
            ' framing values, not the defaults.
            With MainHL7Controller
                .BOM = BOM
                .EOM = EOM
                .SegmentDelimiter = SOM
                .SubComponentDelimiter = SubComponentDelimiter
                .EscapeDelimiter = EscapeDelimiter
                .RepeatDelimiter = RepeatDelimiter
                .ComponentDelimiter = ComponentDelimiter
                .FieldDelimiter = FieldDelimiter
            End With

            ' Data types are loaded before segments. Either failure clears everything.
            If Not LoadAllDataTypes() Then
                Clear()
                Return False
            End If

            If Not LoadAllSegments() Then
                Clear()
                Return False
            End If

            _OpenMode = DefinitionOpenMode.enXML
            DefinitionFileName = ""
            Return True
        Catch ex As Exception
            SetException(ex.Message, "OpenVendorFromXML()", 20012)
            Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks only that the eight required tables exist, not their columns, and uses a distinct
    ''' error number for each missing table. It also adds a CHANGESMADE table when absent, so every
    ''' validated definition carries timestamps.
    ''' </summary>
    Private Function ValidateMyDataSet() As Boolean
        Try
            With MyMainDS
                If Not .Tables.Contains("HL7_VENDORS") Then
                    SetException("Invalid HL7 Vendor Definition - Structure Missing.", "ValidateVendorData()", 20021)
                    Return False
                End If
                If Not .Tables.Contains("HL7_SEGMENTDEFINITIONS") Then
                    SetException("Invalid HL7 Vendor Definition - Structure Missing.", "ValidateVendorData()", 20022)
                    Return False
                End If
                If Not .Tables.Contains("HL7_ELEMENTDEFINITIONS") Then
                    SetException("Invalid HL7 Vendor Definition - Structure Missing.", "ValidateVendorData()", 20023)
                    Return False
                End If
                If Not .Tables.Contains("HL7_DATATYPECOMPONENTS") Then
                    SetException("Invalid HL7 Vendor Definition - Structure Missing.", "ValidateVendorData()", 20024)
                    Return False
                End If
                If Not .Tables.Contains("HL7_DATATYPEDEFINITIONS") Then
                    SetException("Invalid HL7 Vendor Definition - Structure Missing.", "ValidateVendorData()", 20025)
                    Return False
                End If
                If Not .Tables.Contains("HL7_LUTABLENAMES") Then
                    SetException("Invalid HL7 Vendor Definition - Structure Missing.", "ValidateVendorData()", 20026)
                    Return False
                End If
                If Not .Tables.Contains("HL7_LUTABLES") Then
                    SetException("Invalid HL7 Vendor Definition - Structure Missing.", "ValidateVendorData()", 20027)
                    Return False
                End If
                If Not .Tables.Contains("HL7_MSGTYPEDEFINITIONS") Then
                    SetException("Invalid HL7 Vendor Definition - Structure Missing.", "ValidateVendorData()", 20028)
                    Return False
                End If

                If Not .Tables.Contains("CHANGESMADE") Then
                    AddChangesMadeTable(MyMainDS)
                End If

            End With

            Return True
        Catch ex As Exception
            SetException(ex.Message, "ValidateVendorData()", 20019)
            Clear()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Stamps row 0 of CHANGESMADE with the current time, both as a Date and as a string with
    ''' milliseconds, then accepts the changes. A DataSet with no tables is skipped, and any error
    ''' is silently swallowed.
    ''' </summary>
    Public Sub SetLastUpdated(oDS As DataSet)
        Try
            If (oDS.Tables.Count > 0) Then
                If Not oDS.Tables.Contains("CHANGESMADE") Then
                    AddChangesMadeTable(oDS)
                End If
                With oDS.Tables("CHANGESMADE")
                    Dim dtmNow As Date = Now
                    .Rows.Item(0).Item("LastModified") = dtmNow
                    .Rows.Item(0).Item("LastModifiedString") = dtmNow.ToString("yyyy-MM-dd HH:mm:ss.fff")
                    .AcceptChanges()
                End With
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same stamping as the DataSet overload, applied to the loaded definition.
    ''' </summary>
    Public Sub SetLastUpdated()
        Try
            If (MyMainDS.Tables.Count > 0) Then
                If Not MyMainDS.Tables.Contains("CHANGESMADE") Then
                    AddChangesMadeTable(MyMainDS)
                End If
                With MyMainDS.Tables("CHANGESMADE")
                    Dim dtmNow As Date = Now
                    .Rows.Item(0).Item("LastModified") = dtmNow
                    .Rows.Item(0).Item("LastModifiedString") = dtmNow.ToString("yyyy-MM-dd HH:mm:ss.fff")
                    .AcceptChanges()
                End With
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Writes a caller-supplied time. The LastModified setter delegates here.
    ''' </summary>
    Public Sub SetLastUpdated(dateValue As Date)
        Try
            If (MyMainDS.Tables.Count > 0) Then
                If Not MyMainDS.Tables.Contains("CHANGESMADE") Then
                    AddChangesMadeTable(MyMainDS)
                End If
                With MyMainDS.Tables("CHANGESMADE")
                    Dim dtmNow As Date = dateValue
                    .Rows.Item(0).Item("LastModified") = dtmNow
                    .Rows.Item(0).Item("LastModifiedString") = dtmNow.ToString("yyyy-MM-dd HH:mm:ss.fff")
                    .AcceptChanges()
                End With
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' With no tables it returns a time one year ago, and on any error a time fifty years ago, so
    ''' comparisons treat such a definition as old. Reading it may add the CHANGESMADE table as a
    ''' side effect.
    ''' </summary>
    Public ReadOnly Property LastModifiedString As String
        Get
            Try
                If MyMainDS.Tables.Count = 0 Then
                    Dim dtm As Date = Date.Now
                    dtm = dtm.AddYears(-1)
                    Return dtm.ToString("yyyy-MM-dd HH:mm:ss.fff")
                End If
                If Not MyMainDS.Tables.Contains("CHANGESMADE") Then
                    AddChangesMadeTable(MyMainDS)
                End If
                With MyMainDS
                    Return CStr(.Tables("CHANGESMADE").DefaultView.Item(0).Item("LastModifiedString"))
                End With

            Catch ex As Exception
                Dim dtm As Date = Date.Now
                dtm = dtm.AddYears(-50)
                Return dtm.ToString("yyyy-MM-dd HH:mm:ss.fff")
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Uses the same fallbacks as LastModifiedString. The setter does nothing when the DataSet has
    ''' no tables.
    ''' </summary>
    Public Property LastModified As Date
        Get
            Try
                If MyMainDS.Tables.Count = 0 Then
                    Return Date.Now.AddYears(-1)
                End If
                If Not MyMainDS.Tables.Contains("CHANGESMADE") Then
                    AddChangesMadeTable(MyMainDS)
                End If
                With MyMainDS
                    Return CDate(.Tables("CHANGESMADE").DefaultView.Item(0).Item("LastModified"))
                End With
            Catch ex As Exception
                Return Date.Now.AddYears(-50)
            End Try
        End Get
        Set(value As Date)
            Try
                If MyMainDS.Tables.Count = 0 Then Exit Property
                If Not MyMainDS.Tables.Contains("CHANGESMADE") Then
                    AddChangesMadeTable(MyMainDS)
                End If

                SetLastUpdated(value)
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Reads the Created stamp, with the same one-year and fifty-year fallbacks as LastModified.
    ''' </summary>
    Public ReadOnly Property Created() As Date
        Get
            Try
                If MyMainDS.Tables.Count = 0 Then
                    Return Date.Now.AddYears(-1)
                End If
                If Not MyMainDS.Tables.Contains("CHANGESMADE") Then
                    AddChangesMadeTable(MyMainDS)
                End If
                With MyMainDS
                    Return CDate(.Tables("CHANGESMADE").DefaultView.Item(0).Item("Created"))
                End With
            Catch ex As Exception
                Return Date.Now.AddYears(-50)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Adds a single timestamp row. Created is set to now, while LastModified is set twenty years
    ''' back so a new table looks older than any real edit. If BlankUpdatesTable returns Nothing,
    ''' NewRow throws and the error is swallowed, so no table is added.
    ''' </summary>
    Friend Sub AddChangesMadeTable(oDs As DataSet)
        Try
            If Not oDs.Tables.Contains("CHANGESMADE") Then
                Dim newTbl = BlankUpdatesTable()
                Dim newRow = newTbl.NewRow
                Dim nyd As Date = Now.AddYears(-20)
                newRow.Item("Created") = Date.Now
                newRow.Item("LastModified") = nyd
                newRow.Item("LastModifiedString") = nyd.ToString("yyyy-MM-dd HH:mm:ss.fff")
                newTbl.Rows.Add(newRow)
                newTbl.AcceptChanges()
                oDs.Tables.Add(newTbl.Copy)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Schema of the timestamp table: two DateTime columns and a string copy of LastModified.
    ''' </summary>
    Private Function BlankUpdatesTable() As DataTable
        Try
            Dim newTbl As New DataTable With {
                .TableName = "CHANGESMADE"
            }
            With newTbl.Columns
                .Add("LastModified", Type.GetType("System.DateTime", True, True))
                .Add("Created", Type.GetType("System.DateTime", True, True))
                .Add("LastModifiedString", Type.GetType("System.String", True, True))
            End With
            Return newTbl
        Catch
            Return Nothing
        End Try
    End Function
    Private _OpenMode As DefinitionOpenMode = DefinitionOpenMode.enClosed

    ''' <summary>
    ''' Refuses access only when the object is closed and the DataSet has no tables. During
    ''' OpenVendorFromXML the mode is still closed but the tables exist, which is what lets the
    ''' loaders read them. An unknown table name yields Nothing from the collection.
    ''' </summary>
    Public ReadOnly Property InternalTable(strTableName As String) As DataTable
        Get
            Try
                If OpenMode = DefinitionOpenMode.enClosed Then
                    If MyMainDS.Tables.Count = 0 Then
                        SetException("No HL7 Definition is open.", "Definition Access Method", 81225)
                        Return Nothing
                    End If
                End If
                Return MyMainDS.Tables.Item(strTableName)
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' DataSet.Clear removes rows but keeps the tables, so InternalTable and SaveHL7Definition
    ''' still see the empty tables afterwards. Delimiters, framing characters, VendorID and
    ''' LastException are not reset.
    ''' </summary>
    Public Sub Clear()
        If IsNothing(MyMainDS) Then
            MyMainDS = New DataSet
        Else
            MyMainDS.Clear()
        End If
        _VendorName = ""
        _VendorDescription = ""
        _VendorVersion = ""

        AllDataTypes.Clear()
        AllSegments.Clear()
        DefinitionFileName = ""

        _OpenMode = DefinitionOpenMode.enClosed
    End Sub

    ''' <summary>
    ''' Requires at least one table in the DataSet. With blnOverWrite the existing file is deleted
    ''' first. If it still exists after deletion, the error is recorded but the write is still
    ''' attempted. Writing with the schema keeps column types for later reloads. The final existence
    ''' check catches a write that produced no file.
    ''' </summary>
    Public Function SaveHL7Definition(strToFileName As String, Optional blnOverWrite As Boolean = True) As Boolean

        Try
            ClearErrors()
            If MyMainDS.Tables.Count = 0 Then
                SetException("No HL7 Definition is open.", "SaveHL7Definition()", 42001)
                Return False
            End If
            If System.IO.File.Exists(strToFileName) Then
                If blnOverWrite Then
                    System.IO.File.Delete(strToFileName)
                    If System.IO.File.Exists(strToFileName) Then
                        SetException("Error replacing file: " & strToFileName, "SaveHL7Definition()", 42006)
                    End If
                Else
                    SetException("File already exists: " & strToFileName, "SaveHL7Definition()", 42005)
                    Return False
                End If
            End If

            MyMainDS.WriteXml(strToFileName, XmlWriteMode.WriteSchema)

            If Not System.IO.File.Exists(strToFileName) Then
                SetException("Error creating output file!", "SaveHL7Definition()", 42003)
                Return False
            End If
            Return True
        Catch ex As Exception
            SetException(ex.Message, "SaveHL7Definition()", 42002)
            Return False
        End Try
    End Function

End Class
