Imports System.IO
Imports System.Xml

''' <summary>
''' A small wrapper over System.Xml.XmlDocument: open from text or file, read and write
''' attributes, add child elements given as XML text, and save.
''' </summary>
Public Class HTXML
    Private MyDocument As New XmlDocument
    Public ReadOnly Property LastException As New HL7Exception
    Public ReadOnly Property LastError As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property
    Private Sub SetException(strErrorMessage As String, strErrorMethod As String, nErrorNumber As Integer)
        LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
    End Sub

    Public Sub New()
    End Sub
    Public Sub New(oController As UltraPortHL7Controller)
    End Sub

    Public ReadOnly Property XML As String
        Get
            Return MyDocument.OuterXml
        End Get
    End Property

    Public Function OpenFromString(strXML As String) As Boolean
        Try
            LastException.Clear()
            Dim oDocument As New XmlDocument
            oDocument.LoadXml(strXML)
            MyDocument = oDocument
            Return True
        Catch ex As Exception
            SetException(ex.Message, "OpenFromString()", 810001)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' blnIgnoreWhiteSpace drops the file's indentation, so the root's children are all elements.
    ''' </summary>
    Public Function OpenFromFile(strFileName As String, blnIgnoreWhiteSpace As Boolean) As Boolean
        Try
            LastException.Clear()
            ' Callers read the root's children as elements, so indentation is dropped when asked.
            Dim oDocument As New XmlDocument With {.PreserveWhitespace = Not blnIgnoreWhiteSpace}
            oDocument.Load(strFileName)
            MyDocument = oDocument
            Return True
        Catch ex As Exception
            SetException(ex.Message, "OpenFromFile()", 810002)
            Return False
        End Try
    End Function
    Public Function Save(strFileName As String, blnOverwrite As Boolean) As Boolean
        Try
            LastException.Clear()
            If File.Exists(strFileName) AndAlso Not blnOverwrite Then
                SetException("File [" & strFileName & "] already exists", "Save()", 810003)
                Return False
            End If
            MyDocument.Save(strFileName)
            Return True
        Catch ex As Exception
            SetException(ex.Message, "Save()", 810004)
            Return False
        End Try
    End Function

    Public Function GetRootElement() As XmlElement
        Return MyDocument.DocumentElement
    End Function
    Public Function GetRootChildren() As XmlNodeList
        Return MyDocument.DocumentElement.ChildNodes
    End Function
    Public Function GetChildNodes(oNode As XmlNode) As XmlNodeList
        ' Child elements only: an element holding just text has none.
        Return oNode.SelectNodes("*")
    End Function
    Public Function GetChildElements(oNode As XmlNode) As List(Of XmlElement)
        Return oNode.ChildNodes.OfType(Of XmlElement).ToList
    End Function
    Public Function GetAttribute(oNode As XmlNode, strName As String, Optional strDefault As String = "") As String
        Dim oAttribute As XmlAttribute = oNode.Attributes?.ItemOf(strName)
        If oAttribute Is Nothing Then Return strDefault
        Return oAttribute.Value
    End Function
    Public Function SetAttribute(oElement As XmlElement, strName As String, strValue As String) As Boolean
        Try
            oElement.SetAttribute(strName, strValue)
            Return True
        Catch ex As Exception
            SetException(ex.Message, "SetAttribute()", 810005)
            Return False
        End Try
    End Function
    Public Function XMLAddNode(oParent As XmlNode, strXML As String, nIndex As Integer) As XmlNode
        Return XMLAddChildNode(oParent, strXML, nIndex)
    End Function
    ''' <summary>
    ''' Adds the element given as XML text under oParent, at the zero-based child index nIndex, or
    ''' last when nIndex is -1 or past the end. Returns the added element, or Nothing on error.
    ''' </summary>
    Public Function XMLAddChildNode(oParent As XmlNode, strXML As String, nIndex As Integer) As XmlElement
        Try
            Dim oFragment As New XmlDocument
            oFragment.LoadXml(strXML)
            Dim oNew As XmlElement = CType(MyDocument.ImportNode(oFragment.DocumentElement, True), XmlElement)
            If nIndex < 0 OrElse nIndex >= oParent.ChildNodes.Count Then
                oParent.AppendChild(oNew)
            Else
                oParent.InsertBefore(oNew, oParent.ChildNodes(nIndex))
            End If
            Return oNew
        Catch ex As Exception
            SetException(ex.Message, "XMLAddChildNode()", 810006)
            Return Nothing
        End Try
    End Function
End Class
