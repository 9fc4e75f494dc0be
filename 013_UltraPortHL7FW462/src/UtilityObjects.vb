Imports System.Threading
Imports System
Imports System.Collections.Generic

''' <summary>
''' UltraPort uses this to generate random test data.
''' </summary>
''' <remarks></remarks>
Public Class RandomDataClass
    Friend MyRandomGenerator As New Random
    Private MyStateNames As New SortedList
    Private MyCityNames As New SortedList
    Private MyStreetNames As New SortedList
    Private MyLastNames As New SortedList
    Private MyFirstNames As New SortedList
    Private MyMaleFirstNames As New SortedList
    Private MyFemaleFirstNames As New SortedList
    Private Const sUPPERCASE As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
    Private Const sLOWERCASE As String = "abcdefghijklmnopqrstuvwxyz"
    Private _ParentController As UltraPortHL7Controller
    ''' <summary>
    ''' A maximum of 99999 gives a pad length of 5 digits.
    ''' </summary>
    Private MyUniqueControlIDSequence As New UltraPortThreadSafeSequence(99999)


    Friend Sub New(ByVal oParentController As UltraPortHL7Controller)
        _ParentController = oParentController
    End Sub

    ''' <summary>
    ''' returns nothing but Numbers for you to use as unique control ids. The sequence rolls over to its starting value at its maximum value
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UniqueHL7ControlID() As String
        ' Every call advances the shared sequence, so two calls never reuse a counter value until
        ' it wraps.
        Return MyUniqueControlIDSequence.UniqueControlID
    End Function

    Public Function RandomStreetAddress() As String
        Dim strAddress As String
        ' The house number has four digits and never starts with 0.
        strAddress = RandomNumberString(4) & " " & RandomStreetName()
        Return strAddress
    End Function
    ''' <summary>
    ''' The list is pipe-separated and includes DC and the territories as well as the states.
    ''' </summary>
    Private stateABBS As String = "AL|AK|AS|AZ|AR|CA|CO|CT|DE|DC|FM|FL|GA|GU|HI|ID|IL|IN|IA|KS|KY|LA|ME|MH|MD|MA|MI|MN|MS|MO|MT|NE|NV|NH|NJ|NM|NY|NC|ND|MP|OH|OK|OR|PW|PA|PR|RI|SC|SD|TN|TX|UT|VT|VI|VA|WA|WV|WI|WY"

    Public Function RandomStateAbbreviation() As String
        ''=====================================================================
        'Purpose:  Pick a random state or territory abbreviation
        'Inputs:
        'Outputs:  A two letter abbreviation
        ''======================================================================
        Dim s() As String
        Dim u As Integer
        Dim l As Integer
        Dim r As Integer
        s = Split(stateABBS, "|")
        l = 1
        u = UBound(s) + 1
        ' RandomInteger includes both bounds, so 1 to the entry count, less one, covers every
        ' index of the split array.
        r = RandomInteger(l, u) - 1
        Return s(r)
    End Function

    Public Function LookupCodeDescription(ByVal dtLookupTable As DataTable, ByVal strCodeValue As String, Optional ByVal DefaultIfNotFound As String = "") As String
        'Pass in an oledbTable like PatientRaces and a code, and you get its description
        Try
            Dim dvwLookupView As New DataView(dtLookupTable)
            ' A bad filter or a missing CodeValue column throws, and the caller gets the default
            ' instead.
            dvwLookupView.RowFilter = "CodeValue = " & SQuote(strCodeValue)
            If dvwLookupView.Count = 0 Then
                Return DefaultIfNotFound
            Else
                ' Only the first matching row is used when codes repeat. Appending "" makes a
                ' DBNull description come back as an empty string.
                Return dvwLookupView(0).Item("Description") & ""
            End If
        Catch ex As Exception
            Return DefaultIfNotFound
        End Try
    End Function
    Public Function RandomLookupTableDescriptionValue(ByVal dtLookupTable As DataTable) As String
        'Pass in an oledbTable like PatientRaces, and you get a random description
        Try
            With dtLookupTable
                ' An empty table gives an empty string. Any error, such as a missing Description
                ' column, is caught the same way.
                If .Rows.Count = 0 Then
                    Return ""
                End If
                If .Rows.Count = 1 Then
                    Return .Rows(0).Item("Description") & ""
                End If
                Dim intLoercase As Integer = 1
                Dim intUppercase As Integer = dtLookupTable.Rows.Count
                ' Next(1, Count + 1) returns 1 to Count, and subtracting one gives a zero-based
                ' row index. For 5 rows this is 1 to 5, which becomes 0 to 4.
                Dim intRandomIndex As Integer = (MyRandomGenerator.Next(intLoercase, intUppercase + 1) - 1)
                Return .Rows(intRandomIndex).Item("Description") & ""
            End With
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function RandomLookupTableCodeValue(ByVal dtLookupTable As DataTable) As String
        'Pass in an oledbTable like PatientRaces, and you get a random code
        Try
            With dtLookupTable
                If .Rows.Count = 0 Then
                    Return ""
                End If
                If .Rows.Count = 1 Then
                    Return .Rows(0).Item("CodeValue") & ""
                End If
                Dim intLoercase As Integer = 1
                Dim intUppercase As Integer = dtLookupTable.Rows.Count
                Dim intRandomIndex As Integer = (MyRandomGenerator.Next(intLoercase, intUppercase + 1) - 1)
                Return .Rows(intRandomIndex).Item("CodeValue") & ""
            End With
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Will return an empty string if the List Is Empty. Will return the single value if only one value in the list 
    ''' </summary>
    ''' <param name="oListOfValues"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RandomSelection(ByVal oListOfValues As List(Of String)) As String
        'Just a big dumb select function
        Try
            If oListOfValues.Count = 0 Then
                Return ""
            ElseIf oListOfValues.Count = 1 Then
                Return oListOfValues(0)
            End If
            Dim intLoercase As Integer = 1
            Dim intUppercase As Integer = oListOfValues.Count
            Dim intRandomIndex As Integer = (MyRandomGenerator.Next(intLoercase, intUppercase + 1) - 1)
            Return oListOfValues(intRandomIndex)

        Catch ex As Exception
            Return ""
        End Try

    End Function
    Public Function RandomStreetName() As String
        Try
            ' The list is loaded on first use and loaded again on every call while it stays empty.
            If MyStreetNames.Count = 0 Then MyStreetNames = LoadStreetNamesIntoSortedList()
            Dim intLoercase As Integer = 1
            Dim intUppercase As Integer = MyStreetNames.Count
            Dim intRandomIndex As Integer = (MyRandomGenerator.Next(intLoercase, intUppercase + 1) - 1)
            Return MyStreetNames(intRandomIndex)
        Catch ex As Exception
            ' On any failure a fixed name is returned, so callers always get a non-empty value.
            Return "Elm"
        End Try
    End Function
    Public Function RandomSSN() As String
        ' The result has the 3-2-4 SSN layout. Each group starts with a nonzero digit.
        Return RandomNumberString(3) & "-" & RandomNumberString(2) & "-" & RandomNumberString(4)
    End Function
    Public Function RandomPhoneNumber() As String
        ' The result has the (3) 3-4 phone layout. Each group starts with a nonzero digit.
        Return "(" & RandomNumberString(3) & ") " & RandomNumberString(3) & "-" & RandomNumberString(4)
    End Function
    Public Function RandomInteger(ByVal intMinimumValue As Integer, ByVal intMaximumValue As Integer) As Integer
        'Little tricky to use the Random Number generator to find an integer within a specified range. This little handy function does it for you. Just pass
        'in the minimum value that you will accept, and the maximum value that you will accept and you get an integer within those values back 
        Try
            Dim intStartValue As Integer = intMinimumValue
            Dim intEndValue As Integer = intMaximumValue
            ' Random.Next excludes its upper bound, so one is added to make the maximum inclusive.
            ' At Int32.MaxValue the bound stays as is to avoid overflow, so that value cannot come
            ' back. If the minimum is above the maximum, Next throws and the minimum is returned.
            If intEndValue < Int32.MaxValue Then intEndValue = intEndValue + 1
            Return MyRandomGenerator.Next(intStartValue, intEndValue)
        Catch ex As Exception
            Return intMinimumValue
        End Try
    End Function
    Public Function RandomMixedCaseLetters(ByVal intNumberOfCharacters As Integer) As String
        ''=====================================================================
        'Purpose: Generate x number of characters for a random string of mixed case
        'Inputs:  The length of string you want
        'Outputs: Pseudo-Random String of Mixed Case Letters the desired length
        ''======================================================================
        Dim sMIXEDCASE As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
        Dim strReturnString As String = ""
        Dim intPosition As Integer
        Dim intStopPosition As Integer = Len(sMIXEDCASE)
        Do While Len(strReturnString) < intNumberOfCharacters
            ' Mid is 1-based, so positions 1 to 52 cover every letter. A zero or negative length
            ' gives an empty string.
            intPosition = RandomInteger(1, intStopPosition)
            strReturnString = strReturnString & Mid(sMIXEDCASE, intPosition, 1)
        Loop
        Return strReturnString
    End Function
    Public Function RandomLowerCaseLetters(ByVal intNumberOfCharacters As Integer) As String
        ''=====================================================================
        'Purpose: Generate x number of characters for a random string
        'Inputs:  The length of string you want
        'Outputs: Pseudo-Random String of Letters the desired length
        ''======================================================================
        Dim strReturnString As String = ""
        Dim intPosition As Integer
        Dim intStopPosition As Integer = Len(sLOWERCASE)
        Do While Len(strReturnString) < intNumberOfCharacters
            intPosition = RandomInteger(1, intStopPosition)
            strReturnString = strReturnString & Mid(sLOWERCASE, intPosition, 1)
        Loop
        Return strReturnString
    End Function
    Public Function RandomUpperCaseLetters(ByVal intNumberOfCharacters As Integer) As String
        ''=====================================================================
        'Purpose: Generate x number of characters for a random string
        'Inputs:  The length of string you want
        'Outputs: Pseudo-Random String of Letters the desired length
        ''======================================================================
        Dim strReturnString As String = ""
        Dim intPosition As Integer
        Dim intStopPosition As Integer = Len(sUPPERCASE)
        Do While Len(strReturnString) < intNumberOfCharacters
            intPosition = RandomInteger(1, intStopPosition)
            strReturnString = strReturnString & Mid(sUPPERCASE, intPosition, 1)
        Loop
        Return strReturnString
    End Function
    Public Function RandomNumberString(ByVal intNumberOfDigits As Integer) As String
        ''=====================================================================
        'Purpose: Accept a length of Digits and return a random string of numbers representing that number of digits
        '           Not sure if this will ever get used other than to help generate Random Integers. Leaving it for now.
        'Inputs:   Number of Digits you want
        'Outputs:  A random string of digits
        ''======================================================================
        Dim intMaxRange As Integer = Int32.MaxValue - 100
        ' A lower bound of 100 makes every chunk at least 3 digits long. Chunks are appended until
        ' there are enough digits, then the result is cut to length. For example, for 4 digits
        ' "1834920" becomes "1834". The first digit is never 0, because a positive integer has no
        ' leading zero.
        Dim strReturnValue As String = RandomInteger(100, intMaxRange).ToString
        Do Until Len(strReturnValue) >= intNumberOfDigits
            strReturnValue = strReturnValue & RandomInteger(100, Int32.MaxValue - 1000).ToString
        Loop
        Return Left(strReturnValue, intNumberOfDigits)
    End Function
    Public Function RandomCityName() As String
        'Fire it up just one time if need be
        Try
            If MyCityNames.Count = 0 Then MyCityNames = LoadCityNamesIntoSortedList()
            'Find a random entry in the existing array
            Dim intLoercase As Integer = 1
            Dim intUppercase As Integer = MyCityNames.Count
            Dim intRandomIndex As Integer = (MyRandomGenerator.Next(intLoercase, intUppercase + 1) - 1)
            Return MyCityNames(intRandomIndex)
        Catch ex As Exception
            Return "Los Angeles"
        End Try

    End Function

    Public Function RandomFemaleFirstName() As String
        'Fire it up just one time if need be
        Try
            If MyFemaleFirstNames.Count = 0 Then MyFemaleFirstNames = LoadFemaleFirstNamesIntoSortedList()
            'Find a random entry in the existing array
            Dim intLoercase As Integer = 1
            Dim intUppercase As Integer = MyFemaleFirstNames.Count
            Dim intRandomIndex As Integer = (MyRandomGenerator.Next(intLoercase, intUppercase + 1) - 1)
            Return MyFemaleFirstNames(intRandomIndex)
        Catch ex As Exception
            Return "Sarah"
        End Try
    End Function

    Public Function RandomMaleFirstName() As String
        'Fire it up just one time if need be
        Try
            If MyMaleFirstNames.Count = 0 Then MyMaleFirstNames = LoadMaleFirstNamesIntoSortedList()
            'Find a random entry in the existing array
            Dim intLoercase As Integer = 1
            Dim intUppercase As Integer = MyMaleFirstNames.Count
            Dim intRandomIndex As Integer = (MyRandomGenerator.Next(intLoercase, intUppercase + 1) - 1)
            Return MyMaleFirstNames(intRandomIndex)
        Catch ex As Exception
            Return "Frank"
        End Try
    End Function

    Public Function RandomFirstName() As String
        Try
            If MyFirstNames.Count = 0 Then MyFirstNames = LoadFirstNamesIntoSortedList()
            'Find a random entry in the existing array
            Dim intLoercase As Integer = 1
            Dim intUppercase As Integer = MyFirstNames.Count
            Dim intRandomIndex As Integer = (MyRandomGenerator.Next(intLoercase, intUppercase + 1) - 1)
            Return MyFirstNames(intRandomIndex)
        Catch ex As Exception
            Return "John"
        End Try
    End Function

    Public Function RandomLastName() As String
        Try
            If MyLastNames.Count = 0 Then MyLastNames = LoadLastNamesIntoSortedList()
            'Find a random entry in the existing array
            Dim intLowercase As Integer = 1
            Dim intUppercase As Integer = MyLastNames.Count
            Dim intRandomIndex As Integer = (MyRandomGenerator.Next(intLowercase, intUppercase + 1) - 1)
            Return MyLastNames(intRandomIndex)
        Catch ex As Exception
            Return "Smith"
        End Try
    End Function

End Class

''' <summary>
''' This is a counter whose changes are made under a lock and which wraps back to its start value at
''' its maximum.
''' </summary>
Public Class UltraPortThreadSafeSequence
    Private _StartValue As Integer = 0
    ''' <summary>
    ''' The default maximum leaves 100 below Int32.MaxValue, the same limit the constructors
    ''' enforce.
    ''' </summary>
    Private _MaxValue As Integer = Int32.MaxValue - 100
    Private _Value As Integer = 0
    Private _PadLength As Integer = 0
    'Lock locking
    Private ReadOnly m_LockObject As New Object()

    ReadOnly Property UniqueControlID() As String
        Get
            Try
                ' The 15-digit timestamp runs down to milliseconds, and the counter makes IDs
                ' within the same millisecond differ. With a maximum of 99999 the counter pads to
                ' 5 digits, so an ID such as "yyMMddHHmmssfff" followed by "00042" is always 20
                ' characters. If anything fails, a GUID is returned instead, which has a different
                ' length and format.
                Return System.DateTime.Now.ToString("yyMMddHHmmssfff") & NextValue.ToString.PadLeft(_PadLength, "0"c)
            Catch ex As Exception
                Return Guid.NewGuid.ToString
            End Try

        End Get
    End Property

    ReadOnly Property StartingValue() As Integer
        Get
            Return _StartValue
        End Get
    End Property
    ReadOnly Property MaximumValue() As Integer
        Get
            Return _MaxValue
        End Get
    End Property


    ReadOnly Property NextValue() As Integer
        Get
            SyncLock m_LockObject
                ' Wrap-around resets to the start and then adds one, so with start 0 and maximum
                ' 99999 the values run 1 to 99999 and then 1 again. The start value itself is
                ' never returned here.
                If _Value >= _MaxValue Then _Value = _StartValue
                _Value += 1
                Return _Value
            End SyncLock
        End Get
    End Property

    ReadOnly Property CurrentValue() As Integer
        Get
            Return _Value
        End Get
    End Property

    Public Sub Decrement(ByVal ByHowMuch As Integer)
        SyncLock m_LockObject
            Try
                ' The value never goes below the start. An overflow during subtraction also resets
                ' it to the start.
                If _Value - ByHowMuch < _StartValue Then
                    _Value = _StartValue
                Else
                    _Value -= ByHowMuch
                End If
            Catch ex As Exception
                _Value = _StartValue
            End Try
        End SyncLock
    End Sub

    Public Sub Decrement()
        SyncLock m_LockObject
            ' Exiting inside SyncLock still releases the lock.
            If _Value = _StartValue Then Exit Sub
            _Value -= 1
        End SyncLock
    End Sub

    Public Sub Increment(ByVal ByHowMuch As Integer)
        SyncLock m_LockObject
            Try
                ' Addition overflow throws in Visual Basic. The catch then sets the value to the
                ' maximum, so the next NextValue wraps to the start.
                If _Value + ByHowMuch >= _MaxValue Then _Value = _StartValue
                _Value += ByHowMuch
            Catch ex As Exception
                _Value = _MaxValue
            End Try
        End SyncLock
    End Sub

    Public Sub Increment()
        SyncLock m_LockObject
            If _Value >= _MaxValue Then _Value = _StartValue
            _Value += 1
        End SyncLock
    End Sub

    Public Sub SetValue(ByVal intNewValue As Integer)
        SyncLock m_LockObject
            _Value = intNewValue
        End SyncLock
    End Sub

    Public Sub Reset()
        SyncLock m_LockObject
            _Value = _StartValue
        End SyncLock
    End Sub

    Public Sub New()
        ' The pad width comes from Int32.MaxValue - 100, which has 10 digits.
        _PadLength = Len(_MaxValue.ToString)
    End Sub
    Public Sub New(ByVal intStartingValue As Integer, ByVal intMaximumValue As Integer)
        ' The start value must be zero or more, and the maximum must be at most Int32.MaxValue -
        ' 100.
        If intStartingValue < 0 Or intMaximumValue > Int32.MaxValue - 100 Then
            Throw New Exception("Invalid starting/maximum values. StartingValue cannot be less than 0 and MaximumValue cannot be greater than " & (Int32.MaxValue - 100).ToString)
        End If
        If intMaximumValue <= intStartingValue Then
            Throw New Exception("Maximum Value cannot be less than or equal to Starting Value")
        End If
        _StartValue = intStartingValue
        _MaxValue = intMaximumValue
        _Value = intStartingValue
        _PadLength = Len(_MaxValue.ToString)
    End Sub

    Public Sub New(ByVal intMaximumValue As Integer)
        ' Values below 2 are raised to 2. Values above the limit keep the default maximum. The pad
        ' width always follows the maximum actually kept, so 99999 gives 5.
        If intMaximumValue < 2 Then
            _MaxValue = 2
            _PadLength = Len(_MaxValue.ToString)
        ElseIf intMaximumValue > Int32.MaxValue - 100 Then
            _PadLength = Len(_MaxValue.ToString)
        Else
            _MaxValue = intMaximumValue
            _PadLength = Len(_MaxValue.ToString)
        End If

    End Sub


End Class
