''' <summary>
''' Gives derived classes an XML round trip through XmlSerializer. Instance serialization goes
''' through the shared GetSerializedXMLString, which writes UTF-8 without a byte-order mark and
''' without namespace declarations, then passes the text through Functions.SanitizeXmlString with
''' the instance's replacement string. SaveFile and ReadFile wrap this with file I/O, and both
''' record the path in _filename, so the parameterless SaveFile writes back to the file the object
''' was read from or last saved to. The events are Shared, so a handler attached once sees
''' serialization and deserialization of every subclass's instances.
''' </summary>
Public MustInherit Class SerializableObject2

#Region "Objects"
    ''' <summary>
    ''' Holds the path from the last SaveFile(FileName) or from the ReadFile that built the object.
    ''' It stays Nothing for objects made with New or with the public GetDeserializedObject, so
    ''' SaveFile() throws for them.
    ''' </summary>
    Private _filename As String
#End Region

#Region "Properties"
    ''' <summary>
    ''' Passed to SanitizeXmlString by every Serialize, ToString and SaveFile call. The
    ''' parameterless constructor sets it to "".
    ''' </summary>
    Public Overridable Property ReplaceInvalidXMLCharsWith As String
#End Region

#Region "Constructors"
    Public Sub New()
        ReplaceInvalidXMLCharsWith = ""
    End Sub

    Public Sub New(ReplaceInvalidXMLCharsWith As String)
        Me.ReplaceInvalidXMLCharsWith = ReplaceInvalidXMLCharsWith
    End Sub
#End Region

#Region "Events"
    Protected Delegate Sub BeforeSerializingEventHandler(oObject As SerializableObject2)
    ''' <summary>
    ''' Raising a Shared event that has no handlers does nothing, so serialization works the same
    ''' whether or not a subclass subscribes.
    ''' </summary>
    Protected Shared Event BeforeSerializing As BeforeSerializingEventHandler
    Protected Delegate Sub AfterSerializingEventHandler(xmlstring As String)
    Protected Shared Event AfterSerializing As AfterSerializingEventHandler
    Protected Delegate Sub BeforeDeserializingEventHandler(xmlstring As String)
    Protected Shared Event BeforeDeserializing As BeforeDeserializingEventHandler
    Protected Delegate Sub AfterDeserializingEventHandler(oObject As SerializableObject2)
    Protected Shared Event AfterDeserializing As AfterDeserializingEventHandler
    Protected Delegate Sub UnknownElementDeserializingEventHandler(sender As Object, e As System.Xml.Serialization.XmlElementEventArgs)
    Protected Shared Event UnknownElementDeserializing As UnknownElementDeserializingEventHandler
#End Region

#Region "S/D methods"
    Public Overridable ReadOnly Property Filename As String
        Get
            Return _filename
        End Get
    End Property

    ''' <summary>
    ''' Each call performs a full serialization, so string concatenation or debugger display of an
    ''' instance yields the whole XML document.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SerializableObject2.GetSerializedXMLString(Me, ReplaceInvalidXMLCharsWith)
    End Function

    Public Function Serialize() As String
        Return SerializableObject2.GetSerializedXMLString(Me, ReplaceInvalidXMLCharsWith)
    End Function

    Public Overridable Sub SaveFile()
        ' Needs a path recorded earlier by SaveFile(FileName) or ReadFile.
        If String.IsNullOrEmpty(_filename) Then Throw New MemberAccessException("Filename not set.")
        SaveFile(_filename)
    End Sub

    Public Overridable Sub SaveFile(FileName As String)
        ' The path is stored before serializing, so it is remembered even if Serialize throws.
        _filename = FileName
        ' Serialized before the file is opened, so a failure leaves the file as it was.
        Dim sXml As String = Me.Serialize()
        ' FileMode.Create truncates an existing file. WriteLine adds a line terminator after the
        ' XML.
        Dim oFileStream As New System.IO.FileStream(FileName, System.IO.FileMode.Create, System.IO.FileAccess.Write)
        Dim oWriter As New System.IO.StreamWriter(oFileStream)

        oWriter.WriteLine(sXml)
        oWriter.Close()

        oFileStream.Close()
        oWriter.Dispose()
        oFileStream.Dispose()
        oFileStream = Nothing
    End Sub

    ''' <summary>
    ''' StreamReader reads the whole file as text, then the private overload deserializes it and
    ''' stamps the path. An empty or whitespace-only file yields a default instance instead of an
    ''' error.
    ''' </summary>
    Public Shared Function ReadFile(Of T As SerializableObject2)(FileName As String) As T
        Dim sRead As String
        Dim oFileStream As New System.IO.FileStream(FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Dim oReader As New System.IO.StreamReader(oFileStream)

        sRead = oReader.ReadToEnd()
        oReader.Close()

        oFileStream.Close()
        oReader.Dispose()
        oFileStream.Dispose()
        oFileStream = Nothing

        Return GetDeserializedObject(Of T)(sRead, FileName)
    End Function

    Public Shared Function GetSerializedXMLString(oObject As SerializableObject2, Optional ReplaceInvalidXMLCharsWith As String = "") As String
        RaiseEvent BeforeSerializing(oObject)

        ' The serializer is built from the runtime type, so the subclass's members are written and
        ' the root element is named after the subclass.
        Dim serializerObj As New System.Xml.Serialization.XmlSerializer(oObject.GetType())
        Dim XmlNameSpace As New System.Xml.Serialization.XmlSerializerNamespaces
        ' An empty prefix and namespace pair stops XmlSerializer from adding xmlns:xsi and
        ' xmlns:xsd to the root element.
        XmlNameSpace.Add("", "")

        Dim oMemoryStream = New System.IO.MemoryStream()
        ' UTF8Encoding(False) omits the byte-order mark, so the string decoded below does not
        ' begin with U+FEFF.
        Dim oXmlTextWriter = New System.Xml.XmlTextWriter(oMemoryStream, New System.Text.UTF8Encoding(False))
        serializerObj.Serialize(oXmlTextWriter, oObject, XmlNameSpace)

        Dim oRaw As Byte() = oMemoryStream.ToArray()

        oXmlTextWriter.Close()
        oMemoryStream.Close()
        oMemoryStream.Dispose()

        Dim sRet = Functions.SanitizeXmlString(System.Text.Encoding.UTF8.GetString(oRaw, 0, oRaw.Length), ReplaceInvalidXMLCharsWith)

        ' Handlers receive the sanitized string, not the raw serializer output.
        RaiseEvent AfterSerializing(sRet)
        Return sRet
    End Function

    Public Shared Function GetDeserializedObject(Of T As SerializableObject2)(XML As String) As T
        ' Objects made this way have no filename.
        Return GetDeserializedObject(Of T)(XML, Nothing)
    End Function

    Private Shared Function GetDeserializedObject(Of T As SerializableObject2)(XML As String, filename As String) As T
        ' For null, empty or whitespace XML, Activator creates T with nonPublic = True, so a
        ' non-public parameterless constructor is enough. No events are raised on this path. For
        ' example, a zero-byte file read by ReadFile gives a default object whose Filename is that
        ' path.
        If String.IsNullOrWhiteSpace(XML) Then
            Dim oTemp = CType(Activator.CreateInstance(GetType(T), True), T)
            oTemp._filename = filename
            Return oTemp
        End If

        RaiseEvent BeforeDeserializing(XML)

        Dim oRetObj As T
        Dim serializerObj As New System.Xml.Serialization.XmlSerializer(GetType(T))
        ' Elements that T does not map are forwarded to the shared UnknownElementDeserializing
        ' event.
        AddHandler serializerObj.UnknownElement, AddressOf OnUnknownElement
        Dim xmlParserContext As New System.Xml.XmlParserContext(Nothing, Nothing, Nothing, System.Xml.XmlSpace.Default, System.Text.Encoding.UTF8)
        Using xmlTextReader = New System.Xml.XmlTextReader(XML, System.Xml.XmlNodeType.Document, xmlParserContext)
            ' With no resolver, external DTDs and entities are not fetched while parsing.
            xmlTextReader.XmlResolver = Nothing
            ' If the root element does not match T, Deserialize throws InvalidOperationException.
            oRetObj = CType(serializerObj.Deserialize(xmlTextReader), T)
        End Using
        oRetObj._filename = filename
        RemoveHandler serializerObj.UnknownElement, AddressOf OnUnknownElement

        RaiseEvent AfterDeserializing(oRetObj)
        Return oRetObj
    End Function

    Private Shared Sub OnUnknownElement(sender As Object, e As System.Xml.Serialization.XmlElementEventArgs)
        RaiseEvent UnknownElementDeserializing(sender, e)
    End Sub
#End Region

End Class
