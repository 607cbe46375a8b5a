' Replaces the outside library WelsaLio_GP (can't be had): only the members ElreFen calls.
Imports System.IO
Imports System.Xml

Namespace _Config
    ''' <summary>
    ''' When the settings reach the file: Automatic at each _Write; After once the writing is over
    ''' (the file name changes or the object is disposed); Manual when Manual mode is left, if
    ''' anything changed; ManualForce when it is left, changed or not.
    ''' </summary>
    Public Enum EnumWhenWriteMode
        Automatic
        After
        Manual
        ManualForce
    End Enum

    ''' <summary>
    ''' A settings file in XML: headers holding keys with text values.
    ''' &lt;Config&gt;&lt;Header Name="Row"&gt;&lt;Key Name="Height"&gt;22&lt;/Key&gt;&lt;/Header&gt;&lt;/Config&gt;
    ''' </summary>
    Public Class CConfig
        Implements IDisposable

        Private oDoc As XmlDocument
        Private sFileName As String = ""
        Private eWhenWrite As EnumWhenWriteMode = EnumWhenWriteMode.After
        Private bChanged As Boolean
        Private oHeaderSelected As XmlElement

        Public Sub New()
            _New_Document()
        End Sub

        ''' <summary>
        ''' The file; setting it first saves what the previous file still has pending, then reads the
        ''' new one ("" leaves an empty document).
        ''' </summary>
        Public Property _FileName() As String
            Get
                Return sFileName
            End Get
            Set(ByVal value As String)
                If eWhenWrite = EnumWhenWriteMode.Automatic OrElse eWhenWrite = EnumWhenWriteMode.After Then _Save(False)
                sFileName = If(value, "")
                _New_Document()
                If sFileName.Length > 0 AndAlso File.Exists(sFileName) Then
                    Try
                        oDoc.Load(sFileName)
                    Catch
                        _New_Document()
                    End Try
                End If
                bChanged = False
            End Set
        End Property

        Public Property _WhenWrite() As EnumWhenWriteMode
            Get
                Return eWhenWrite
            End Get
            Set(ByVal value As EnumWhenWriteMode)
                If value <> eWhenWrite Then
                    Select Case eWhenWrite
                        Case EnumWhenWriteMode.Manual
                            _Save(False)
                        Case EnumWhenWriteMode.ManualForce
                            _Save(True)
                    End Select
                    eWhenWrite = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Removes every header.
        ''' </summary>
        Public Sub _ClearAll()
            oDoc.DocumentElement.RemoveAll()
            oHeaderSelected = Nothing
            bChanged = True
            If eWhenWrite = EnumWhenWriteMode.Automatic Then _Save(False)
        End Sub

        Public Sub _Write(ByVal sHeader As String, ByVal sKey As String, ByVal sValue As String)
            Dim oHeader As XmlElement = _Header(sHeader, True)
            Dim oKey As XmlElement = _Key(oHeader, sKey)
            If oKey Is Nothing Then
                oKey = oDoc.CreateElement("Key")
                oKey.SetAttribute("Name", sKey)
                oHeader.AppendChild(oKey)
            End If
            oKey.InnerText = If(sValue, "")
            bChanged = True
            If eWhenWrite = EnumWhenWriteMode.Automatic Then _Save(False)
        End Sub

        ''' <summary>
        ''' The value of a key, sDefault when the header or the key is missing.
        ''' </summary>
        Public Function _Read(ByVal sHeader As String, ByVal sKey As String, Optional ByVal sDefault As String = "") As String
            Dim oKey As XmlElement = _Key(_Header(sHeader, False), sKey)
            If oKey Is Nothing Then Return sDefault
            Return oKey.InnerText
        End Function

        ''' <summary>
        ''' Selects a header by name or by position (0 is the first); False when there is none.
        ''' </summary>
        Public Function _HeaderSelect(ByVal oHeader As Object) As Boolean
            If TypeOf oHeader Is String Then
                oHeaderSelected = _Header(CStr(oHeader), False)
            Else
                Dim oList As XmlNodeList = oDoc.DocumentElement.SelectNodes("Header")
                Dim iIndex As Integer = CInt(oHeader)
                oHeaderSelected = If(iIndex >= 0 AndAlso iIndex < oList.Count, CType(oList(iIndex), XmlElement), Nothing)
            End If
            Return oHeaderSelected IsNot Nothing
        End Function

        Private Sub _New_Document()
            oDoc = New XmlDocument()
            oDoc.AppendChild(oDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
            oDoc.AppendChild(oDoc.CreateElement("Config"))
            oHeaderSelected = Nothing
        End Sub

        Private Function _Header(ByVal sHeader As String, ByVal bCreate As Boolean) As XmlElement
            For Each oNode As XmlElement In oDoc.DocumentElement.SelectNodes("Header")
                If String.Compare(oNode.GetAttribute("Name"), sHeader, True) = 0 Then Return oNode
            Next
            If Not bCreate Then Return Nothing
            Dim oHeader As XmlElement = oDoc.CreateElement("Header")
            oHeader.SetAttribute("Name", sHeader)
            oDoc.DocumentElement.AppendChild(oHeader)
            Return oHeader
        End Function

        Private Function _Key(ByVal oHeader As XmlElement, ByVal sKey As String) As XmlElement
            If oHeader Is Nothing Then Return Nothing
            For Each oNode As XmlElement In oHeader.SelectNodes("Key")
                If String.Compare(oNode.GetAttribute("Name"), sKey, True) = 0 Then Return oNode
            Next
            Return Nothing
        End Function

        Private Sub _Save(ByVal bForce As Boolean)
            If sFileName.Length = 0 OrElse Not (bChanged OrElse bForce) Then Exit Sub
            Dim sFolder As String = Path.GetDirectoryName(Path.GetFullPath(sFileName))
            If Not Directory.Exists(sFolder) Then Directory.CreateDirectory(sFolder)
            oDoc.Save(sFileName)
            bChanged = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If eWhenWrite = EnumWhenWriteMode.Automatic OrElse eWhenWrite = EnumWhenWriteMode.After Then _Save(False)
            oDoc = Nothing
            oHeaderSelected = Nothing
        End Sub
    End Class
End Namespace
