' Holds named RTF documents read from an XML data file and places them in RichTextBox controls or
' report windows. Assigning MyFileName, including through the constructor, reloads every document
' into a sorted list keyed by the upper-cased name, so lookups ignore case. Errors are recorded
' with SetError and read through IsError and LastError rather than thrown. DocumentExists clears
' that error state on every lookup.
Imports System.IO
Imports System.Windows.Forms

Friend Class clsDocumentStore
   ''' <summary>
   ''' Keys are document names in upper case; values are the stored document text, which is assigned
   ''' to RichTextBox.Rtf as RTF.
   ''' </summary>
   Private MyDocuments As New SortedList

   Public Property MyFileName() As String
      Get
         Return _MyFileName
      End Get
      Set(ByVal value As String)

         _MyFileName = value
         ReloadAllData()
      End Set
   End Property
   Private _MyFileName As String = ""
   ''' <summary>
   ''' On a missing name, records the error, replaces the box content with an RTFBuilder's output
   ''' and returns False. On success, it shows the document and moves the caret and scroll position
   ''' to the top. If assigning the text throws, the box shows the exception message as plain text.
   ''' </summary>
   Friend Function LoadDocumentFromStore(ByVal obRTF As RichTextBox, ByVal strDocumentName As String) As Boolean
      Try
         If DocumentExists(strDocumentName) = False Then
            Dim strTitle As String = String.Concat("The document resource requested (", strDocumentName, ") was not found in the document store. ", System.Environment.NewLine, System.Environment.NewLine, "Source File: ", MyFileName)
            SetError(strTitle)
            Dim ob As New RTFBuilder()
            ob.rtFormat("Tahoma", 10, System.Drawing.FontStyle.Regular, HorizontalAlignment.Left, 3, 1)
            obRTF.Rtf = ob.RTF
            Return False
         End If
         obRTF.Rtf = MyDocuments(strDocumentName.ToUpper())
         obRTF.SelectionStart = 0
         obRTF.SelectionLength = 0
         obRTF.ScrollToCaret()
         Return True

      Catch ex As Exception
         SetError(ex.Message)
         obRTF.Clear()
         obRTF.Text = ex.Message
         Return False
      End Try


   End Function

   ''' <summary>
   ''' Shows the document in an RTF report window, or a message box when the name is missing; an
   ''' empty document shows nothing, and exceptions are swallowed.
   ''' </summary>
   Friend Sub ShowStoreReport(ByVal strDocumentName As String, Optional ByVal strReportCaption As String = "System Report")
      Try
         Dim bShow As Boolean = True
         Dim strBody As String
         If DocumentExists(strDocumentName) = False Then
            bShow = False
            strBody = String.Concat("The document resource requested (", strDocumentName, ") was not found in the document store")
         Else
            strBody = GetDocumentFromStore(strDocumentName)
         End If

         If Len(strBody) > 0 Then
            Dim ob As New RTFBuilder()
            If bShow = True Then
               ob.ShowRTFReport(strBody, strReportCaption)
            Else
               System.Windows.Forms.MessageBox.Show(strBody, "Error:ReportStore()")
            End If
            ob = Nothing
         End If
      Catch ex As Exception
      End Try
   End Sub
   ''' <summary>
   ''' A missing name returns an explanatory sentence rather than an empty string, so callers that
   ''' must tell the cases apart should call DocumentExists first; an empty string comes back only
   ''' after an exception.
   ''' </summary>
   Friend Function GetDocumentFromStore(ByVal strDocumentName As String) As String
      Try
         If DocumentExists(strDocumentName) = False Then
            Return String.Concat("The document resource requested (", strDocumentName, ") was not found in the document store")
         End If
         Return MyDocuments(strDocumentName.ToUpper())

      Catch ex As Exception
         SetError(ex.Message)
         Return ""
      End Try

   End Function

   Friend Function DocumentExists(ByVal strDocumentName As String) As Boolean
      Try
         ClearErrors()
         strDocumentName = strDocumentName.ToUpper
         If MyDocuments.IndexOfKey(strDocumentName) < 0 Then Return False
         Return True
      Catch ex As Exception
         Me.SetError(ex.Message)
         Return False
      End Try
   End Function
   ''' <summary>
   ''' The list is emptied first, so a missing or invalid file leaves an empty store. The file must
   ''' hold a table named DOCUMENTSTORE with DSName and DSDocument columns. Two names differing only
   ''' in case make SortedList.Add throw, which stops the load at that row and returns False with
   ''' the earlier rows kept.
   ''' </summary>
   Friend Function ReloadAllData() As Boolean
      Try
         MyDocuments.Clear()
         ClearErrors()
         If File.Exists(MyFileName) = False Then
            SetError(String.Concat("Document Store datafile not found (", MyFileName, ")"))
            Return False
         End If
         Dim dt As New DataTable()
         dt.ReadXml(MyFileName)
         If dt.TableName <> "DOCUMENTSTORE" Then
            SetError(String.Concat("Invalid Document Store datafile ( Table:", dt.TableName, ")"))
            Return False
         End If
         For Each obRow As DataRow In dt.Rows
            MyDocuments.Add(obRow("DSName").ToString.ToUpper, obRow("DSDocument").ToString)
         Next
         Return True
      Catch ex As Exception
         SetError(ex.Message)
         Return False
      End Try

   End Function
   Public Function ClearErrors()
      SetError("")
      Return True
   End Function
   Public ReadOnly Property LastError()
      Get
         Return m_sLastError
      End Get
   End Property
   Public ReadOnly Property IsError()
      Get
         Return m_bIsError
      End Get
   End Property
   Private m_bIsError As Boolean = False
   Private m_sLastError As String = ""
   ''' <summary>
   ''' The length converts to the Boolean flag, so an empty message clears IsError.
   ''' </summary>
   Public Sub SetError(ByVal sError As String)
      m_sLastError = sError
      m_bIsError = sError.Length
   End Sub

   Public Sub New(ByVal strFileName As String)
      MyFileName = strFileName
   End Sub
End Class
