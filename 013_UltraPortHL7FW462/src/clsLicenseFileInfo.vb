' Finds and grades a product license file in a given folder, and keeps the result in this object's
' public properties. ScanforLicense checks the folder and stores it with a trailing separator in
' LicenseFolder. It then hands off by license type to one ScanFor* method. Each of those builds a
' machine-specific file name from a Make*ProductID function fed by MyComputerName, loads that file
' through a per-product license class, and copies its term, expiry and type flags here. Score sums
' up the outcome, from 0 for no usable license to 100 for a perpetual one. Errors are recorded in
' LastException rather than thrown, so after a False result callers read Score and LastException.
Imports System.IO
Imports System.Security.AccessControl

''' <summary>
''' An instance holds the result of the latest scan, but flags such as IsDeveloper and
''' IsShortTermLicense are only ever set True by the scans and never cleared, so they carry over
''' when one instance scans twice.
''' </summary>
Friend Class clsLicenseFileInfo
    Private _LastException As New HL7Exception
    Private _ParentController As UltraPortHL7Controller
    Public Sub New(oParentDefinition As UltraPortHL7Controller)
    '------------------------------------------------------------------------------
    ' Here when the Class is created
    '------------------------------------------------------------------------------
        _ParentController = oParentDefinition
    End Sub
    '------------------------------------------------------------------------------
    ' Exception properties and methods
    '------------------------------------------------------------------------------
    Public ReadOnly Property LastException() As HL7Exception
        Get
            Return _LastException
        End Get
    End Property

    Public Sub ClearErrors()
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Records the error on LastException; any failure while recording is swallowed, so reporting
    ''' an error never raises out of a scan.
    ''' </summary>
    Private Sub SetException(strErrorMessage As String, Optional strErrorMethod As String = "", Optional nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when a license file for LicenseType was found and accepted. An unmatched
    ''' type returns False and leaves Score and LastException as they were.
    ''' </summary>
    Public Function ScanforLicense(strFolder As String, LicenseType As UltraPortHL7Controller.QualifyingLicenseTypeEnum) As Boolean
        Try
            ' A missing folder sets Score to 0 before returning, so a caller reading Score sees no
            ' license rather than a value left from an earlier scan.
            If IsFolder(strFolder) = False Then
                Score = 0
                SetException("Folder Not found: " & strFolder, "ScanforLicenseMain()", 877109)
                Return False
            End If
            ' LicenseFolder must end in a separator because every ScanFor* method appends a bare
            ' file name to it.
            LicenseFolder = AddBackSlash(strFolder)

            Select Case LicenseType

                Case UltraPortHL7Controller.QualifyingLicenseTypeEnum.enUltrPortCodeObjects
                    Return ScanForCodeObjectsLicense()

                Case UltraPortHL7Controller.QualifyingLicenseTypeEnum.enCymeTia
                    Return ScanForCymeTiaLicense()

                Case UltraPortHL7Controller.QualifyingLicenseTypeEnum.enListener
                    Return ScanForListenerLicense()

                Case UltraPortHL7Controller.QualifyingLicenseTypeEnum.enRouter
                    Return ScanForRouterLicense()

                Case UltraPortHL7Controller.QualifyingLicenseTypeEnum.enSQLSchema
                    Return ScanForSQLSchemaLicense()

                Case UltraPortHL7Controller.QualifyingLicenseTypeEnum.enPostmaster
                    Return ScanForPostmasterLicense()

                Case UltraPortHL7Controller.QualifyingLicenseTypeEnum.enHL7Notepad
                    Return ScanForNotepadLicense()

                Case Else
                    Return False

            End Select
        Catch ex As Exception
            SetException(ex.Message, "ScanforLicenseMain()", 887632)
            Return False
        End Try
    End Function
    Private Function ScanForCodeObjectsLicense() As Boolean
        Dim strFile As String, fileExists As Boolean
        Try
            ' LimitedFunctionality starts True and is cleared only after the file is found and
            ' registered, so every early exit leaves the restricted state.
            LimitedFunctionality = True

            Dim codeObjLicense As New clsCodeObjectsLicense
            ' The file name embeds the ProductID reported by the license object, so a license file
            ' whose name carries another ID is not found here.
            strFile = LicenseFolder & "License.codeobjects." & codeObjLicense.ProductID & ".lic"
            fileExists = IsFile(strFile)
            If fileExists = False Then
                Score = 0
                Return False
            End If
            ProductID = codeObjLicense.ProductID

            LicenseExists = fileExists
            If fileExists Then

                codeObjLicense.LicenseFileName = strFile
                ' Refresh loads the file assigned on the line above, so LicenseFileName must be
                ' set first, and IsRegistered is meaningful only after Refresh.
                codeObjLicense.Refresh()
                If codeObjLicense.IsRegistered = False Then
                    Score = 0
                    Return False
                End If

                LicenseTerm = codeObjLicense.LicenseTerm
                ExpiresOn = codeObjLicense.ExpiresOn
                IsDemo = codeObjLicense.IsDemo
                LimitedFunctionality = False

                ' For development or runtime licenses, a LicenseTerm of 0 or less counts as
                ' perpetual: expiry moves 50 years ahead and Score is 100. Otherwise Score is 50
                ' while ExpiresOn is still ahead and 1 once it has passed.
                If codeObjLicense.IsDevelopment Or codeObjLicense.IsRuntime Then
                    IsDeveloper = True
                    If codeObjLicense.LicenseTerm <= 0 Then '' Perpetual Developer

                        ExpiresOn = Now.AddYears(50)
                        Score = 100
                    Else
                        IsShortTermLicense = True
                        ' Compare < 0 counts a license expiring exactly now as still live. The
                        ' Notepad and CymeTia demo checks use <= 0, which counts it as expired.
                        If DateTime.Compare(ExpiresOn, Now()) < 0 Then
                            Score = 1
                        Else
                            Score = 50

                        End If
                    End If
                End If

                ' The demo test runs last, so it overrides any score above. A demo scores 3 while
                ' unexpired and 1 after, and LicenseTerm is reported as 30 whatever the file
                ' holds.
                If IsDemo Then
                    IsShortTermLicense = True
                    LicenseTerm = 30
                    If DateTime.Compare(ExpiresOn, Now()) < 0 Then
                        Score = 1
                    Else
                        Score = 3
                    End If
                End If
                ' IsRuntime is reported False here even for a runtime license; among the scans,
                ' only the CymeTia runtime branch sets it True.
                IsRuntime = False
                FileName = strFile
                FileTitle = GetFileTitle(FileName)
                LicenseExists = True
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            SetException(ex.Message, "ScanforListenerLicense()", 877633)
            Return False
        End Try
    End Function
    Private Function ScanForListenerLicense() As Boolean
        Dim strFile As String, fileExists As Boolean
        Try
            LimitedFunctionality = True

            ' The name is built from this class's MakeListenerProductID before the license object
            ' exists, while ProductID below is taken from the license object itself.
            strFile = LicenseFolder & "License.uplistener." & MakeListenerProductID() & ".lic"
            fileExists = IsFile(strFile)
            If fileExists = False Then
                Score = 0
                Return False
            End If

            Dim uplLicense As New clsListenerLicense
            ProductID = uplLicense.ProductID

            LicenseExists = fileExists
            If fileExists Then

                uplLicense.LicenseFileName = strFile
                uplLicense.Refresh()
                If uplLicense.IsRegistered = False Then
                    Score = 0
                    Return False
                End If

                LicenseTerm = uplLicense.LicenseTerm
                ExpiresOn = uplLicense.ExpiresOn
                ' Only the Listener scan copies a port count; the other scans leave
                ' LicensePortCount unchanged.
                LicensePortCount = uplLicense.PortLicenses
                IsDemo = uplLicense.IsDemo

                ' A development license keeps functionality limited, while demo and runtime
                ' licenses lift the limit. A license with none of the three flags keeps the True
                ' set at the top.
                If uplLicense.IsDevelopment Then
                    LimitedFunctionality = True
                    IsDeveloper = True
                ElseIf uplLicense.IsDemo Then
                    LimitedFunctionality = False

                ElseIf uplLicense.IsRuntime Then
                    LimitedFunctionality = False
                    IsDeveloper = True
                End If
                ' IsRuntime is cleared before the test below, so that test rests on IsDeveloper
                ' alone. A demo-only license skips it unless IsDeveloper is still True from an
                ' earlier scan on this instance.
                IsRuntime = False
                If IsDeveloper Or IsRuntime Then
                    If uplLicense.LicenseTerm <= 0 Then '' Perpetual Developer

                        ExpiresOn = Now.AddYears(50)
                        Score = 100
                    Else
                        IsShortTermLicense = True
                        If DateTime.Compare(ExpiresOn, Now()) < 0 Then
                            Score = 1
                        Else
                            Score = 50

                        End If
                    End If
                End If

                If IsDemo Then
                    IsShortTermLicense = True
                    LicenseTerm = 30
                    If DateTime.Compare(ExpiresOn, Now()) < 0 Then
                        Score = 1
                    Else
                        Score = 3
                    End If
                End If

                IsRuntime = False
                FileName = strFile
                FileTitle = GetFileTitle(FileName)
                LicenseExists = True
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            SetException(ex.Message, "ScanforListenerLicense()", 877633)
            Return False
        End Try
    End Function
    Private Function ScanForPostmasterLicense() As Boolean
        Dim strFile As String, fileExists As Boolean
        Try
            LimitedFunctionality = True

            strFile = LicenseFolder & "License.uphl7postmaster." & MakePostmasterProductID() & ".lic"
            fileExists = IsFile(strFile)
            If fileExists = False Then
                Score = 0
                Return False

            End If

            Dim UPMLicense As New clsPostmasterLicense
            ProductID = UPMLicense.ProductID

            LicenseExists = fileExists
            If fileExists Then

                UPMLicense.LicenseFileName = strFile
                UPMLicense.Refresh()
                If UPMLicense.IsRegistered = False Then
                    Score = 0
                    Return False
                End If
                LicenseTerm = UPMLicense.LicenseTerm
                ExpiresOn = UPMLicense.ExpiresOn


                IsDemo = UPMLicense.IsDemo

                If UPMLicense.IsDevelopment Then
                    LimitedFunctionality = True


                ElseIf UPMLicense.IsDemo Then
                    LimitedFunctionality = False

                ElseIf UPMLicense.IsRuntime Then
                    LimitedFunctionality = False


                End If

                ' This test reads the license's own flags rather than IsDeveloper, so a flag left
                ' from an earlier scan cannot pull a demo into the 50/100 scoring.
                If UPMLicense.IsDevelopment Or UPMLicense.IsRuntime Then

                    IsDeveloper = True
                    If UPMLicense.LicenseTerm <= 0 Then

                        ExpiresOn = Now.AddYears(50)
                        Score = 100
                    Else
                        IsShortTermLicense = True
                        If DateTime.Compare(ExpiresOn, Now()) < 0 Then
                            Score = 1
                        Else
                            Score = 50

                        End If
                    End If
                End If

                If IsDemo Then
                    IsShortTermLicense = True
                    LicenseTerm = 30
                    If DateTime.Compare(ExpiresOn, Now()) < 0 Then
                        Score = 1
                    Else
                        Score = 3
                    End If
                End If

                IsRuntime = False
                FileName = strFile
                FileTitle = GetFileTitle(FileName)
                LicenseExists = True
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            SetException(ex.Message, "ScanforListenerLicense()", 877633)
            Return False
        End Try
    End Function


    Private Function ScanForRouterLicense() As Boolean
        Dim strFile As String, fileExists As Boolean
        Try
            LimitedFunctionality = True

            strFile = LicenseFolder & "License.uprouter." & MakeRouterProductID() & ".lic"
            fileExists = IsFile(strFile)
            If fileExists = False Then
                Score = 0
                Return False
            End If


            Dim routerLicense As New clsRouterLicense
            ProductID = routerLicense.ProductID

            LicenseExists = fileExists
            If fileExists Then

                routerLicense.LicenseFileName = strFile
                routerLicense.Refresh()
                If routerLicense.IsRegistered = False Then
                    Score = 0
                    Return False
                End If
                LicenseTerm = routerLicense.LicenseTerm
                ExpiresOn = routerLicense.ExpiresOn


                IsDemo = routerLicense.IsDemo

                If routerLicense.IsDevelopment Then
                    LimitedFunctionality = True


                ElseIf routerLicense.IsDemo Then
                    LimitedFunctionality = False

                ElseIf routerLicense.IsRuntime Then
                    LimitedFunctionality = False


                End If

                If routerLicense.IsDevelopment Or routerLicense.IsRuntime Then

                    IsDeveloper = True
                    If routerLicense.LicenseTerm <= 0 Then

                        ExpiresOn = Now.AddYears(50)
                        ' A perpetual development license still has LimitedFunctionality True from
                        ' above and so scores 2, while a perpetual runtime license scores 100. For
                        ' example, IsDevelopment with LicenseTerm 0 gives Score 2.
                        If LimitedFunctionality = True Then
                            Score = 2
                        Else
                            Score = 100
                        End If
                    Else
                        IsShortTermLicense = True
                        If DateTime.Compare(ExpiresOn, Now()) < 0 Then
                            Score = 1
                        Else
                            Score = 50

                        End If
                    End If
                End If

                If IsDemo Then
                    IsShortTermLicense = True
                    LicenseTerm = 30
                    If DateTime.Compare(ExpiresOn, Now()) < 0 Then
                        Score = 1
                    Else
                        Score = 3
                    End If
                End If

                IsRuntime = False
                FileName = strFile
                FileTitle = GetFileTitle(FileName)
                LicenseExists = True
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            SetException(ex.Message, "ScanforRouterLicense()", 877621)
            Return False
        End Try
    End Function
    Private Function ScanForSQLSchemaLicense() As Boolean
        Dim strFile As String, fileExists As Boolean
        Try
            LimitedFunctionality = True

            ' MakeSQLProductID shares the derivation of the Notepad and Postmaster IDs, not the
            ' Router one.
            strFile = LicenseFolder & "License.upmssql." & MakeSQLProductID() & ".lic"
            fileExists = IsFile(strFile)
            If fileExists = False Then
                Score = 0
                Return False
            End If

            Dim schemaLicense As New clsSQLLicense
            ProductID = schemaLicense.ProductID

            LicenseExists = fileExists
            If fileExists Then

                schemaLicense.LicenseFileName = strFile
                schemaLicense.Refresh()
                If schemaLicense.IsRegistered = False Then
                    Score = 0
                    Return False
                End If
                LicenseTerm = schemaLicense.LicenseTerm
                ExpiresOn = schemaLicense.ExpiresOn


                IsDemo = schemaLicense.IsDemo

                If schemaLicense.IsDevelopment Then
                    LimitedFunctionality = True


                ElseIf schemaLicense.IsDemo Then
                    LimitedFunctionality = False

                ElseIf schemaLicense.IsRuntime Then
                    LimitedFunctionality = False


                End If

                If schemaLicense.IsDevelopment Or schemaLicense.IsRuntime Then

                    IsDeveloper = True
                    If schemaLicense.LicenseTerm <= 0 Then

                        ExpiresOn = Now.AddYears(50)
                        Score = 100
                    Else
                        IsShortTermLicense = True
                        If DateTime.Compare(ExpiresOn, Now()) < 0 Then
                            Score = 1
                        Else
                            Score = 50

                        End If
                    End If
                End If

                If IsDemo Then
                    IsShortTermLicense = True
                    LicenseTerm = 30
                    If DateTime.Compare(ExpiresOn, Now()) < 0 Then
                        Score = 1
                    Else
                        Score = 3
                    End If
                End If

                IsRuntime = False
                FileName = strFile
                FileTitle = GetFileTitle(FileName)
                LicenseExists = True
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            SetException(ex.Message, "ScanforRouterLicense()", 877621)
            Return False
        End Try
    End Function
    Private Function ScanForNotepadLicense() As Boolean
        Dim strFile As String, fileExists As Boolean
        Try
            LimitedFunctionality = True
            ' Here the ID comes first and the suffix is .upnpd.lic, unlike the
            ' License.<product>.<id>.lic pattern of the other scans.
            strFile = LicenseFolder & MakeNotePadProductID() & ".upnpd.lic"
            fileExists = IsFile(strFile)
            If fileExists = False Then
                Score = 0
                Return False

            End If
            Dim notepadLicense As New clsNotepadLicense
            ProductID = notepadLicense.ProductID
            LicenseExists = fileExists
            If fileExists Then

                notepadLicense.LicenseFileName = strFile
                notepadLicense.Refresh()
                If notepadLicense.IsRegistered = False Then
                    Score = 0
                    Return False
                End If
                ' LicenseTerm is fixed at 0 rather than read from the file; the demo block below
                ' may raise it to 30.
                LicenseTerm = 0
                ExpiresOn = notepadLicense.ExpiresOn

                IsDemo = notepadLicense.IsDemo
                ' A developer or runtime Notepad license is treated as perpetual with no term
                ' test: Score 100, and LimitedFunctionality stays True.
                If notepadLicense.IsDeveloperLicense Or notepadLicense.IsRuntime = True Then
                    Score = 100
                    IsDeveloper = True
                    LimitedFunctionality = True
                    ExpiresOn = Now.AddYears(50)
                    IsShortTermLicense = False
                End If

                If IsDemo Then
                    IsShortTermLicense = True
                    LicenseTerm = 30
                    LimitedFunctionality = False
                    If DateTime.Compare(ExpiresOn, Now()) <= 0 Then
                        Score = 1
                    Else
                        Score = 3
                    End If
                End If

                IsRuntime = False
                FileName = strFile
                FileTitle = GetFileTitle(FileName)
                LicenseExists = True
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            SetException(ex.Message, "ScanforRouterLicense()", 877621)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Either the fixed CymeTia.lic or the machine-code file &lt;id&gt;.MC.lic counts. An exception
    ''' while checking returns False without touching Score.
    ''' </summary>
    Private Function CymeTiaLicenseFileExists() As Boolean

        Try
            'First lets check the normal cymetia.lic file
            If IsFile(LicenseFolder & "CymeTia.lic") Then
                Return True
            End If
            ' now check the "machine code named file 
            If IsFile(LicenseFolder & MakeCymeTiaProductID() & ".MC.lic") Then
                Return True
            End If
            Score = 0
            Return False
        Catch ex As Exception

            Return False
        End Try
    End Function
    Private Function ScanForCymeTiaLicense() As Boolean
        Dim strRuntimeFile As String
        Dim strFile As String, fileExists As Boolean, runtimeFileExists As Boolean
        Dim CymeTiaLicense As CymeTiaLicense
        Try
            LimitedFunctionality = True
            fileExists = CymeTiaLicenseFileExists()
            If fileExists = False Then
                Return False
            End If
            CymeTiaLicense = New CymeTiaLicense
            ' ProductID comes from the license object's MakeProductID, while the runtime file name
            ' below uses this class's MakeCymeTiaProductID.
            ProductID = CymeTiaLicense.MakeProductID
            strFile = LicenseFolder & "CymeTia.lic"
            strRuntimeFile = LicenseFolder & MakeCymeTiaProductID() & ".MC.lic"
            fileExists = IsFile(strFile)
            runtimeFileExists = IsFile(strRuntimeFile)
            ' Score is reset before either file is read, so every False return from here on
            ' reports 0.
            Score = 0
            ' The plain CymeTia.lic file is checked first, and a development license in it wins.
            ' Any other content, or an error, falls through to the machine-code runtime file.
            If fileExists Then

                CymeTiaLicense.FileName = strFile
                CymeTiaLicense.Refresh()
                ' A read error is recorded but does not stop the scan; the runtime file still gets
                ' its turn, and any error there is recorded as well.
                If CymeTiaLicense.IsError Then
                    SetException(CymeTiaLicense.LastError, "CymeTia License", 3431256)
                Else

                    If CymeTiaLicense.IsDevelopment Then

                        Score = 100
                        FileName = strFile
                        FileTitle = GetFileTitle(FileName)
                        ExpiresOn = Now.AddYears(50)
                        IsDeveloper = True
                        LicenseExists = True
                        LimitedFunctionality = False
                        IsShortTermLicense = False
                        Return True

                    End If

                End If

            End If
            ' In the runtime file, a development license scores 100 with no limits, a runtime
            ' license scores 2 with limited functionality, and a demo scores 3 or 1 by expiry. Any
            ' other content falls through to return False with Score 0.
            If runtimeFileExists Then
                CymeTiaLicense.FileName = strRuntimeFile
                CymeTiaLicense.Refresh()
                If CymeTiaLicense.IsError Then
                    SetException(CymeTiaLicense.LastError, "CymeTia Runtime License", 3431254)
                Else
                    If CymeTiaLicense.IsDevelopment Then

                        FileName = strRuntimeFile ' We found a MC runtime file for a developer licensed computer since this is a development machine
                        FileTitle = GetFileTitle(FileName)

                        ExpiresOn = Now.AddYears(50)
                        IsDeveloper = True
                        LimitedFunctionality = False
                        LicenseExists = True
                        IsShortTermLicense = False
                        Score = 100
                        Return True

                    ElseIf CymeTiaLicense.IsRuntime Then
                        FileName = strRuntimeFile
                        FileTitle = GetFileTitle(FileName)
                        ExpiresOn = Now.AddYears(50)
                        IsDeveloper = False
                        LimitedFunctionality = True
                        ' This is the only branch among the scans that leaves IsRuntime True;
                        ' every other scan clears it.
                        IsRuntime = True
                        LicenseExists = True
                        LimitedFunctionality = True
                        IsShortTermLicense = False
                        Score = 2
                        Return True

                    ElseIf CymeTiaLicense.IsDemo Then

                        FileName = strRuntimeFile
                        LimitedFunctionality = False
                        FileTitle = GetFileTitle(FileName)
                        ' The demo branch alone takes its expiry from the file's ExpiresOnDate;
                        ' the other CymeTia branches push expiry 50 years ahead.
                        ExpiresOn = CymeTiaLicense.ExpiresOnDate
                        IsDeveloper = False
                        IsRuntime = False
                        IsDemo = True
                        LimitedFunctionality = False
                        IsShortTermLicense = True
                        LicenseExists = True
                        If DateTime.Compare(ExpiresOn, Now()) <= 0 Then
                            Score = 1
                        Else
                            Score = 3
                        End If
                        Return True

                    End If
                End If
            End If

            Return False

        Catch ex As Exception
            SetException(ex.Message, "ScanforCymeTiaLicense()", 887633)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds a 23-character machine ID from MyComputerName. Ten characters are each shifted by
    ''' their 1-based position and written as hex, then grouped 5-5-5-5 with dashes.
    ''' </summary>
    Friend Function MakeNotePadProductID() As String
        Dim strTemp As String
        Dim strTemp1 As String
        Dim ptr As Long
        'First make sure this is the correct size "xxxxxxxxxx"
        strTemp = MyComputerName
        If Len(strTemp) < 10 Then
            ' An empty computer name never grows, so this loop needs a non-empty name. A
            ' 3-character name such as "PC1" repeats to 12 characters, "PC1PC1PC1PC1", before the
            ' later trim.
            Do While Len(strTemp) < 10
                strTemp = strTemp & MyComputerName
            Loop
        ElseIf Len(strTemp) > 10 Then
            strTemp = Right(strTemp, 10)
        End If
        ' This family pads or keeps the right ten characters, appends the first and last
        ' characters of the name, then keeps the right ten again. "PC1" gives "C1PC1PC1P1", not
        ' the "PC1PC1PC1P" of the Router, CymeTia and Listener IDs, so the two families never
        ' yield the same ID for one machine.
        strTemp = strTemp & Left(MyComputerName, 1) & Right(MyComputerName, 1)

        'Trim it to 10 characters
        If Len(strTemp) > 10 Then
            strTemp = Right(strTemp, 10)
        End If
        'Make last check
        strTemp1 = ""
        For ptr = 1 To 10
            Dim chrChar As String = Mid(strTemp, CInt(ptr), 1)
            ' Hex does not pad, unlike ToHex in the sibling functions. For shifted codes from 16
            ' to 255 both give the same two digits; for example, "P" (code 80) at position 1 gives
            ' 81, written 51.
            strTemp1 = strTemp1 & Hex(ptr + Asc(chrChar))
        Next
        ' With 20 hex digits, the four groups take characters 1-5, 6-10, 11-15 and 16-20.
        Return Left(strTemp1, 5) & "-" & Mid(strTemp1, 6, 5) & "-" & Mid(strTemp1, 11, 5) & "-" & Right(strTemp1, 5)
    End Function
    Friend Function MakeSQLProductID() As String
        Dim strTemp As String
        Dim strTemp1 As String
        Dim ptr As Long
        'First make sure this is the correct size "xxxxxxxxxx"
        strTemp = MyComputerName
        If Len(strTemp) < 10 Then
            Do While Len(strTemp) < 10
                strTemp = strTemp & MyComputerName
            Loop
        ElseIf Len(strTemp) > 10 Then
            strTemp = Right(strTemp, 10)
        End If
        strTemp = strTemp & Left(MyComputerName, 1) & Right(MyComputerName, 1)

        'Trim it to 10 characters
        If Len(strTemp) > 10 Then
            strTemp = Right(strTemp, 10)
        End If
        'Make last check
        strTemp1 = ""
        For ptr = 1 To 10
            Dim chrChar As String = Mid(strTemp, CInt(ptr), 1)
            ' CByte throws OverflowException when position plus character code exceeds 255.
            ' Nothing here catches it, so it reaches the calling scan's Catch, which returns
            ' False.
            strTemp1 = strTemp1 & ToHex(CByte(ptr + Asc(chrChar)))
        Next
        Return Left(strTemp1, 5) & "-" & Mid(strTemp1, 6, 5) & "-" & Mid(strTemp1, 11, 5) & "-" & Right(strTemp1, 5)
    End Function
    ''' <summary>
    ''' Uses the same derivation as MakeSQLProductID, so Postmaster and SQL license files on one
    ''' machine carry the same ID.
    ''' </summary>
    Friend Function MakePostmasterProductID() As String
        Dim strTemp As String
        Dim strTemp1 As String
        Dim ptr As Long
        'First make sure this is the correct size "xxxxxxxxxx"
        strTemp = MyComputerName
        If Len(strTemp) < 10 Then
            Do While Len(strTemp) < 10
                strTemp = strTemp & MyComputerName
            Loop
        ElseIf Len(strTemp) > 10 Then
            strTemp = Right(strTemp, 10)
        End If
        strTemp = strTemp & Left(MyComputerName, 1) & Right(MyComputerName, 1)

        'Trim it to 10 characters
        If Len(strTemp) > 10 Then
            strTemp = Right(strTemp, 10)
        End If
        'Make last check
        strTemp1 = ""
        For ptr = 1 To 10
            Dim chrChar As String = Mid(strTemp, CInt(ptr), 1)
            strTemp1 = strTemp1 & ToHex(CByte(ptr + Asc(chrChar)))
        Next
        Return Left(strTemp1, 5) & "-" & Mid(strTemp1, 6, 5) & "-" & Mid(strTemp1, 11, 5) & "-" & Right(strTemp1, 5)
    End Function
    ''' <summary>
    ''' Delegates to the license class instead of deriving the ID from MyComputerName here.
    ''' </summary>
    Friend Function MakeCodeObjectsProductID() As String
        Dim codeObjLicense As New clsCodeObjectsLicense
        Return codeObjLicense.MakeSimpleProductID
    End Function

    ''' <summary>
    ''' Router, CymeTia and Listener IDs keep the left ten characters of the name and add no first
    ''' or last characters. The second trim matters only when the padding loop overshoots: "PC1"
    ''' repeats to "PC1PC1PC1PC1" and is cut to "PC1PC1PC1P".
    ''' </summary>
    Friend Function MakeRouterProductID() As String
        Dim strTemp As String
        Dim strTemp1 As String
        Dim ptr As Integer
        'First make sure this is the correct size "xxxxxxxxxx"
        strTemp = MyComputerName
        If Len(strTemp) < 10 Then
            Do While Len(strTemp) < 10
                strTemp = strTemp & MyComputerName
            Loop
        ElseIf Len(strTemp) > 10 Then
            strTemp = Left(strTemp, 10)
        End If
        'Trim it to 10 characters
        If Len(strTemp) > 10 Then
            strTemp = Left(strTemp, 10)
        End If
        'Make last check
        strTemp1 = ""
        For ptr = 1 To 10
            Dim chrChar As String = Mid(strTemp, ptr, 1)
            strTemp1 = strTemp1 & ToHex(CByte(ptr + Asc(chrChar)))
        Next
        Return Left(strTemp1, 5) & "-" & Mid(strTemp1, 6, 5) & "-" & Mid(strTemp1, 11, 5) & "-" & Right(strTemp1, 5)

    End Function
    ''' <summary>
    ''' Uses the same derivation as MakeRouterProductID and MakeListenerProductID, so those license
    ''' files on one machine share one ID.
    ''' </summary>
    Friend Function MakeCymeTiaProductID() As String

        Dim strTemp As String
        Dim strTemp1 As String
        Dim ptr As Long
        'First make sure this is the correct size "xxxxxxxxxx"
        strTemp = MyComputerName
        If Len(strTemp) < 10 Then
            Do While Len(strTemp) < 10
                strTemp = strTemp & MyComputerName
            Loop
        ElseIf Len(strTemp) > 10 Then
            strTemp = Left(strTemp, 10)
        End If
        'Trim it to 10 characters
        If Len(strTemp) > 10 Then
            strTemp = Left(strTemp, 10)
        End If
        'Make last check
        strTemp1 = ""
        For ptr = 1 To 10
            Dim chrChar As String = Mid(strTemp, CInt(ptr), 1)
            strTemp1 = strTemp1 & ToHex(CByte(ptr + Asc(chrChar)))
        Next
        Return Left(strTemp1, 5) & "-" & Mid(strTemp1, 6, 5) & "-" & Mid(strTemp1, 11, 5) & "-" & Right(strTemp1, 5)

    End Function
    Friend Function MakeListenerProductID() As String

        Dim strTemp As String
        Dim strTemp1 As String
        Dim ptr As Long
        'First make sure this is the correct size "xxxxxxxxxx"
        strTemp = MyComputerName
        If Len(strTemp) < 10 Then
            Do While Len(strTemp) < 10
                strTemp = strTemp & MyComputerName
            Loop
        ElseIf Len(strTemp) > 10 Then
            strTemp = Left(strTemp, 10)
        End If
        'Trim it to 10 characters
        If Len(strTemp) > 10 Then
            strTemp = Left(strTemp, 10)
        End If
        'Make last check
        strTemp1 = ""
        For ptr = 1 To 10
            Dim chrChar As String = Mid(strTemp, CInt(ptr), 1)
            strTemp1 = strTemp1 & ToHex(CByte(ptr + Asc(chrChar)))
        Next
        Return Left(strTemp1, 5) & "-" & Mid(strTemp1, 6, 5) & "-" & Mid(strTemp1, 11, 5) & "-" & Right(strTemp1, 5)

    End Function
    ''' <summary>
    ''' Read once from My.Computer.Name when the instance is built. Every Make*ProductID function
    ''' reads it, and because it is settable, IDs can be produced for another name.
    ''' </summary>
    Friend Property MyComputerName As String = My.Computer.Name.ToString

    ''' <summary>
    ''' Gives two uppercase hex digits for any Byte; for example, 10 gives "0A" and 200 gives "C8".
    ''' </summary>
    Friend Function ToHex(nVal As Byte) As String
        Try
            Dim res As String = nVal.ToString("x").ToUpper
            If res.Length < 2 Then
                Return res.PadLeft(2, "0"c)
            Else
                Return res
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Property LicenseTerm As Integer = 0

    Public Property LicenseFolder As String = ""
    ''' <summary>
    ''' Values set by the scans are 0 (none or unregistered), 1 (expired), 2 (restricted perpetual
    ''' or CymeTia runtime), 3 (live demo), 50 (live fixed-term) and 100 (perpetual).
    ''' </summary>
    Public Property Score As Integer = 0
    Public Property MyLicenseType As UltraPortHL7Controller.QualifyingLicenseTypeEnum = UltraPortHL7Controller.QualifyingLicenseTypeEnum.enCymeTia
    Public Property FileTitle As String = ""

    Public Property FileName As String = ""

    Public Property LicenseExists As Boolean = False
    Public Property ProductID As String = ""
    Public Property IsDemo As Boolean = False
    Public Property IsDeveloper As Boolean = False
    Public Property IsRuntime As Boolean = False
    Public Property IsShortTermLicense As Boolean = False
    ''' <summary>
    ''' Defaults to True, so an instance that has not completed a scan reports restricted
    ''' functionality.
    ''' </summary>
    Public Property LimitedFunctionality As Boolean = True
    Public Property LicensePortCount As Integer = 0
    ''' <summary>
    ''' Defaults to one minute before construction, so IsExpired reads True until a scan sets a real
    ''' expiry.
    ''' </summary>
    Public Property ExpiresOn As DateTime = Now.AddMinutes(-1)
    Public ReadOnly Property IsExpired As Boolean
        Get
            ' Uses a strict comparison, so a license whose ExpiresOn equals the current time is
            ' not yet expired here.
            If DateTime.Now > ExpiresOn Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

End Class
