Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.Win32.Registry
Imports System.Text
Imports System.Runtime.InteropServices

''' <summary>
''' Keeps an application's settings in a Hashtable and persists them under
''' Software\CompanyName\AppName in the chosen registry hive. Values whose type code is Object are
''' stored as BinaryFormatter byte blobs, and other values are stored as they are.
''' </summary>
Public Class AppSettings
    ''' <summary>
    ''' Holds the live settings for the whole class. Indexer reads, form loads and form saves all go
    ''' through this table, and Read, ReadSpecific and Save move it to and from the registry.
    ''' </summary>
    Public localAppSettings As New Hashtable()
    Public AppName As String
    Public RegHive As Microsoft.Win32.RegistryHive

    ''' <summary>
    ''' Set only by the constructor; it forms the middle segment of every registry path the class
    ''' builds.
    ''' </summary>
    Private CompanyName As String

    ''' <summary>
    ''' Builds the same path that Read, ReadSpecific and Save build inline. For example, AppName
    ''' "Viewer" with the default company gives "Software\Example Software Co\Viewer".
    ''' </summary>
    Public Function GetBaseKey() As String
        Return "Software\" & CompanyName & "\" & AppName
    End Function

    ''' <summary>
    ''' Looks only at the in-memory table, so it reports False for a setting still in the registry
    ''' until Read or ReadSpecific has loaded it.
    ''' </summary>
    Public ReadOnly Property HasSetting(ByVal Setting) As Boolean
        Get
            Return localAppSettings.ContainsKey(Setting)
        End Get
    End Property
    ''' <summary>
    ''' A stored value always wins over DefaultValue. On a miss, SetDefault writes the default into
    ''' the table, and SaveNow then writes the whole table to the registry. For example,
    ''' settings("Width", 800, True) on a missing key stores 800 and returns it.
    ''' </summary>
    Public Default ReadOnly Property Item(Setting As Object, Optional DefaultValue As Object = Nothing, Optional SetDefault As Boolean = False, Optional SaveNow As Boolean = False)
        Get
            If HasSetting(Setting) = True Then
                Return localAppSettings(Setting)
            Else
                If SetDefault = True Then
                    localAppSettings(Setting) = DefaultValue
                    If SaveNow = True Then Save()
                End If
                Return DefaultValue
            End If


        End Get
    End Property

    ''' <summary>
    ''' Loads only chosen settings into the live table and leaves every other in-memory setting
    ''' untouched. With Exclusion False, only names in the list are copied; with Exclusion True,
    ''' every name except those in the list is copied.
    ''' </summary>
    Public Sub ReadSpecific(SettingsToRead As List(Of String), Optional Exclusion As Boolean = False)
        Dim bf As New BinaryFormatter

        Dim RegSettings = New Hashtable
        ' Reads into a scratch table first, so the key filter is applied before anything reaches
        ' localAppSettings.
        Common.RegKeyToHashTable(RegSettings, RegHive, "Software\" & CompanyName & "\" & AppName, Common.RegKeyToHashTableMode.RegRead)

        For Each key In RegSettings.Keys
            If (Exclusion = False AndAlso SettingsToRead.Contains(key)) OrElse (Exclusion = True AndAlso Not SettingsToRead.Contains(key)) Then
                ' Every Byte array read back is taken to be a blob written by Save and is
                ' deserialized. This round-trips because Save also serializes plain Byte arrays,
                ' whose type code is Object.
                If RegSettings(key).GetType.ToString = "System.Byte[]" Then
                    Dim s = New MemoryStream
                    s.Write(RegSettings(key), 0, RegSettings(key).length)
                    s.Position = 0

                    localAppSettings(key) = bf.Deserialize(s)
                Else
                    localAppSettings(key) = RegSettings(key)
                End If
            End If

        Next
    End Sub
    ''' <summary>
    ''' Loads every value under the application key straight into the live table, then turns the
    ''' stored byte blobs back into objects.
    ''' </summary>
    Public Sub Read()
        Dim bf As New BinaryFormatter

        Common.RegKeyToHashTable(localAppSettings, RegHive, "Software\" & CompanyName & "\" & AppName, Common.RegKeyToHashTableMode.RegRead)

        ' The loop writes into localAppSettings, and changing a Hashtable while enumerating its
        ' own keys throws. So the keys come from a clone.
        Dim RegSettings As Hashtable = localAppSettings.Clone()
        For Each key In RegSettings.Keys
            If RegSettings(key).GetType.ToString = "System.Byte[]" Then
                Dim s = New MemoryStream
                s.Write(RegSettings(key), 0, RegSettings(key).length)
                s.Position = 0

                localAppSettings(key) = bf.Deserialize(s)

            End If
        Next
    End Sub
    ''' <summary>
    ''' Serializes object-typed values into a copy, so the live table keeps the real objects while
    ''' the registry gets byte blobs.
    ''' </summary>
    Public Sub Save()

        ' Get a binary formatter to handle serialization
        Dim bf As New BinaryFormatter
        ' Save each key

        Dim RegSettings As Hashtable = localAppSettings.Clone()
        For Each Key In localAppSettings.Keys
            ' Strings, Booleans, Decimals and other primitives have their own type code and are
            ' written directly. Arrays, lists and custom types fall here. A setting holding
            ' Nothing has no type, so GetType throws at this point.
            If Type.GetTypeCode(localAppSettings(Key).GetType) = TypeCode.Object Then
                Dim s = New MemoryStream
                bf.Serialize(s, localAppSettings(Key))
                RegSettings(Key) = s.ToArray
            End If
        Next

        Common.RegKeyToHashTable(RegSettings, RegHive, "Software\" & CompanyName & "\" & AppName, Common.RegKeyToHashTableMode.RegSave)

    End Sub
    ''' <summary>
    ''' Copies values between the live table and the direct children of refControls that have Tag
    ''' "save", keyed by control name. It does not descend into child containers. Mode strings other
    ''' than "save" and "load" do nothing.
    ''' </summary>
    Public Sub SaveLoadFormSettings(ByRef refControls As Control.ControlCollection, Optional mode As String = "save", Optional savedropdowns As Boolean = False)

        For Each Control As Control In refControls
            If Control.Tag = "save" Then
                Select Case mode
                    Case "save"

                        If TypeOf Control Is ComboBox Then
                            Dim cCombo = DirectCast(Control, ComboBox)
                            If savedropdowns = True Then
                                If cCombo.DropDownStyle = ComboBoxStyle.DropDown Then
                                    ' Add current text to the list if it is not in the list.
                                    If cCombo.Text <> "" And cCombo.Items.IndexOf(cCombo.Text) = -1 Then

                                        cCombo.Items.Add(cCombo.Text)

                                    End If

                                    ' Save items from the combo's list.
                                    If cCombo.Items.Count > 0 Then
                                        Dim sVal As String
                                        ' Builds a String array by writing each item into the last
                                        ' slot and then growing the array by one. For items A and
                                        ' B this gives lengths 2 and then 3, and the final trim
                                        ' leaves [A, B].
                                        Dim aString(0) As String
                                        For Each sVal In cCombo.Items
                                            aString(aString.Length - 1) = sVal
                                            ReDim Preserve aString(aString.Length)
                                        Next
                                        ReDim Preserve aString(aString.Length - 2)

                                        ' Stored under "Name.Items" so it does not collide with
                                        ' the combo's own Text entry.
                                        localAppSettings(cCombo.Name & ".Items") = aString
                                    Else
                                        localAppSettings.Remove(cCombo.Name & ".Items")
                                    End If
                                End If
                            End If
                            ' The typed text is stored whether or not savedropdowns is set.
                            localAppSettings(cCombo.Name) = cCombo.Text
                        ElseIf TypeOf Control Is CheckBox Then
                            Dim cCheck = DirectCast(Control, CheckBox)
                            localAppSettings(cCheck.Name) = cCheck.Checked
                        ElseIf TypeOf Control Is NumericUpDown Then
                            Dim cNum = DirectCast(Control, NumericUpDown)
                            localAppSettings(cNum.Name) = cNum.Value
                        ElseIf TypeOf Control Is TextBox Then
                            Dim cText = DirectCast(Control, TextBox)
                            localAppSettings(cText.Name) = cText.Text
                        End If

                        ' Runs once per tagged control, so one save pass writes the registry once
                        ' per such control.
                        Save()
                    Case "load"
                        If TypeOf Control Is ComboBox Then
                            Dim cCombo = DirectCast(Control, ComboBox)
                            ' A missing setting yields Nothing from the Hashtable. That clears the
                            ' text here, unchecks a CheckBox and sets a NumericUpDown to 0, which
                            ' throws if 0 lies outside its Minimum to Maximum range.
                            cCombo.Text = localAppSettings(cCombo.Name)
                            If savedropdowns = True Then
                                ' Replace the cbo's contents with the saved items.
                                If cCombo.DropDownStyle = ComboBoxStyle.DropDown And localAppSettings.ContainsKey(cCombo.Name & ".Items") Then
                                    cCombo.Items.Clear()
                                    ' The stored String array converts to Object() through array
                                    ' covariance. This holds both before a registry round trip and
                                    ' after one, since Read deserializes it back to String().
                                    cCombo.Items.AddRange(DirectCast(localAppSettings(cCombo.Name & ".Items"), Object()))
                                End If
                            End If

                        ElseIf TypeOf Control Is CheckBox Then
                            Dim cCheck = DirectCast(Control, CheckBox)
                            cCheck.Checked = localAppSettings(cCheck.Name)
                        ElseIf TypeOf Control Is NumericUpDown Then
                            Dim cNum = DirectCast(Control, NumericUpDown)
                            cNum.Value = localAppSettings(cNum.Name)
                        ElseIf TypeOf Control Is TextBox Then
                            Dim cText = DirectCast(Control, TextBox)
                            cText.Text = localAppSettings(cText.Name)
                        End If
                End Select
            End If

        Next

    End Sub
    ''' <summary>
    ''' With no arguments, the key is Software\Example Software Co\ with an empty application name,
    ''' under HKEY_LOCAL_MACHINE.
    ''' </summary>
    Public Sub New(Optional valAppName As String = "", Optional valCompanyName As String = "Example Software Co", Optional valRegHive As Microsoft.Win32.RegistryHive = Microsoft.Win32.RegistryHive.LocalMachine)
        AppName = valAppName
        CompanyName = valCompanyName
        RegHive = valRegHive
    End Sub

End Class
''' <summary>
''' Collects every file path matching a pattern under a directory tree into ReturnFiles.
''' </summary>
Public Class RecursiveFileList
    ''' <summary>
    ''' Works depth first and adds a directory's own files before visiting its subdirectories. The
    ''' pattern filters files only, so every subdirectory is entered. Calling it again appends to
    ''' the existing list.
    ''' </summary>
    Public Sub ProcessDirectory(ByVal parentDir As String, ByVal pattern As String)

        Dim files As String() = Directory.GetFiles(parentDir, pattern)
        ' Process the list of files found in the directory.
        Dim fileName As String
        For Each fileName In files
            ReturnFiles.Add(fileName)
        Next fileName

        Dim subdirectoryEntries As String() = Directory.GetDirectories(parentDir)
        ' Recurse into subdirectories of this directory.
        Dim subdirectory As String
        For Each subdirectory In subdirectoryEntries
            ProcessDirectory(subdirectory, pattern)
        Next subdirectory

    End Sub 'ProcessDirectory


    ''' <summary>
    ''' Created by the constructor, which must run before ProcessDirectory because ProcessDirectory
    ''' adds to this list without creating it.
    ''' </summary>
    Public ReturnFiles As ArrayList
    Public Sub New(Optional dir As String = "", Optional pattern As String = "*")
        ReturnFiles = New ArrayList
        If dir <> "" Then
            ' Process the list of files found in the directory.
            ProcessDirectory(dir, pattern)
        End If
    End Sub
End Class
Module XmlHelper
    ''' <summary>
    ''' Re-indents XML by parsing it and writing it back out. Any parse or write failure returns the
    ''' input unchanged instead of throwing.
    ''' </summary>
    Public Function FormatXml(inputXml As String) As String
        ' create an XML document object
        Try
            Dim document As New XmlDocument()
            Dim stringBuilder As New StringBuilder()

            ' load the xml into the document 
            document.Load(New StringReader(inputXml))
            ' use a text writer with indenting to save the xml to the string builder object
            Using textWriter As New XmlTextWriter(New StringWriter(stringBuilder))
                textWriter.Formatting = Formatting.Indented
                textWriter.Indentation = 4
                document.Save(textWriter)
            End Using
            ' return the resulting string from the documents 
            Return stringBuilder.ToString()
        Catch ex As Exception
            ' if the xml is invalid, just return as is
            Return inputXml
        End Try
    End Function
    ''' <summary>
    ''' Writes one child element per key under a HashTable root, using the key as the element name
    ''' and the value's string form as its text. A key that is not a valid XML name, such as "my
    ''' key" or "1st", makes CreateElement throw.
    ''' </summary>
    Public Sub HashTableToXml(ht As Hashtable, file As String)
        Dim XmlDoc As New XmlDocument
        XmlDoc.LoadXml("<HashTable></HashTable>")

        For Each Key As String In ht.Keys
            Dim newelement As XmlElement
            newelement = XmlDoc.CreateElement(Key)
            newelement.InnerText = ht(Key)
            XmlDoc.DocumentElement.AppendChild(newelement)
        Next

        XmlDoc.Save(file)
    End Sub
    ''' <summary>
    ''' Builds the same flat shape under a Dictionary root and returns it unsaved.
    ''' Pickler.DictionaryToXmlString relies on this.
    ''' </summary>
    Public Function DictionaryToXmlDocument(dic As Dictionary(Of String, String)) As XmlDocument
        Dim XmlDoc As New XmlDocument
        XmlDoc.LoadXml("<Dictionary></Dictionary>")

        For Each Key As String In dic.Keys
            Dim newelement As XmlElement
            newelement = XmlDoc.CreateElement(Key)
            newelement.InnerText = dic(Key)
            XmlDoc.DocumentElement.AppendChild(newelement)
        Next

        Return XmlDoc
    End Function

    ''' <summary>
    ''' Reverses HashTableToXml, but every value comes back as a String. Each child of the root is
    ''' cast to XmlElement, so a comment or text node there throws. A repeated element name keeps
    ''' its last value.
    ''' </summary>
    Public Function XmlToHashTable(file As String) As Hashtable
        Dim XmlDoc As New XmlDocument
        Dim elem As XmlElement

        Dim HT As New Hashtable
        XmlDoc.Load(file)

        For Each elem In XmlDoc.DocumentElement.ChildNodes
            HT(elem.Name) = elem.InnerText
        Next
        Return HT
    End Function
    Public Function XmlToHashTableStream(xmlstream As System.IO.Stream) As Hashtable
        Dim XmlDoc As New XmlDocument
        Dim elem As XmlElement

        Dim HT As New Hashtable
        XmlDoc.Load(xmlstream)

        For Each elem In XmlDoc.DocumentElement.ChildNodes
            HT(elem.Name) = elem.InnerText
        Next
        Return HT
    End Function
    ''' <summary>
    ''' Reading InnerText on Nothing throws. The Catch swallows it, and the function then returns
    ''' its default value of False.
    ''' </summary>
    Public Function ElementExists(e As XmlElement) As Boolean
        Try
            Dim test = e.InnerText
            Return True
        Catch
        End Try
    End Function
End Module
Module Pickler
    ''' <summary>
    ''' Same layout as XmlHelper.HashTableToXml but with a Dictionary root, so XmlToDictionary can
    ''' read the file back.
    ''' </summary>
    Public Sub DictionaryToXml(ByVal dic As Dictionary(Of String, String), file As String)
        Dim XmlDoc As New XmlDocument
        XmlDoc.LoadXml("<Dictionary></Dictionary>")

        For Each Key As String In dic.Keys
            Dim newelement As XmlElement
            newelement = XmlDoc.CreateElement(Key)
            newelement.InnerText = dic(Key)
            XmlDoc.DocumentElement.AppendChild(newelement)
        Next

        XmlDoc.Save(file)
    End Sub
    ''' <summary>
    ''' Child elements become entries, and a later duplicate name overwrites an earlier one.
    ''' </summary>
    Public Function XmlToDictionary(file As String) As Dictionary(Of String, String)
        Dim XmlDoc As New XmlDocument
        Dim elem As XmlElement

        Dim Dic As New Dictionary(Of String, String)
        XmlDoc.Load(file)

        For Each elem In XmlDoc.DocumentElement.ChildNodes
            Dic(elem.Name) = elem.InnerText
        Next
        Return Dic
    End Function

    ' Function for converting Dictionary into XML serialized string
    Public Function DictionaryToXmlString(ByVal Dic As Dictionary(Of String, String)) As String

        ' Declare required variables
        Dim xml As XmlDocument
        Dim xmlStringIO As IO.StringWriter
        Dim xmlTextWriter As XmlTextWriter
        Dim xmlString As String

        ' Initialize the variables
        xml = XmlHelper.DictionaryToXmlDocument(Dic)
        xmlStringIO = New IO.StringWriter
        xmlTextWriter = New XmlTextWriter(xmlStringIO)
        ' The document is written without indentation. Closing the writer flushes its buffer into
        ' the StringWriter before ToString reads it.
        xml.WriteTo(xmlTextWriter)
        xmlTextWriter.Close()

        xmlString = xmlStringIO.ToString

        xmlStringIO.Close()
        Return xmlString

    End Function

    ' Function for converting an XML serialized Dictionary string back to a Dictionary
    Public Function XmlStringToDictionary(ByVal Xml As String) As Dictionary(Of String, String)

        ' Declare required variables
        Dim xml_doc As XmlDocument
        Dim elem As XmlElement
        Dim ret_val As Dictionary(Of String, String)

        ' Initialize variables
        xml_doc = New XmlDocument()
        ' Parses the same flat Dictionary shape that DictionaryToXmlString produces.
        Using sread As New IO.StringReader(Xml)
            xml_doc.Load(sread)
            sread.Close()
        End Using

        ' Load the dictionary with the data from the XML document
        ret_val = New Dictionary(Of String, String)
        For Each elem In xml_doc.DocumentElement.ChildNodes
            ret_val(elem.Name) = elem.InnerText
        Next
        Return ret_val

    End Function

    'reciprocal functions for thing of any type.
    'Serialize/Pickle object to file.
    Public Sub PickleToFile(obj As Object, pickle As String)
        ' Create a formatter
        Dim bf As New BinaryFormatter
        ' Create the file stream
        Dim fs As System.IO.FileStream
        Try
            ' FileMode.Create truncates an existing file, so a failed write can leave it partly
            ' written.
            fs = New System.IO.FileStream(pickle, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
            ' Serialize object to the file
            bf.Serialize(fs, obj)
            ' Close the file
            fs.Close()
        Catch ex As Exception
            If Not fs Is Nothing Then fs.Close()
            ' Any failure, including an object that is not serializable, surfaces as a plain
            ' Exception whose message is prefixed "Pickle error.".
            Throw New Exception("Pickle error. " & ex.Message)
        End Try

    End Sub

    'Deserialize/Unpickle object from file.
    Public Function PickleFromFile(pickle As String, Optional ByVal [default] As Object = Nothing) As Object
        'Return if file doesn't exist.
        Dim fs As IO.FileStream
        Try
            ' A missing file returns the caller's default without touching the disk further. A
            ' file that exists but cannot be read raises a Pickle error instead.
            If Not System.IO.File.Exists(pickle) Then
                Return [default]
            Else
                ' Create the file stream
                fs = New IO.FileStream(pickle, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                ' Create the formatter
                Dim bf As New BinaryFormatter
                ' The binder is consulted for each type named in the stream, so a refused type
                ' stops deserialization with a SerializationException that is rewrapped below.
                bf.Binder = New PickleBinder
                ' Use the formatter to get the object from the serialization
                Dim ret = bf.Deserialize(fs)
                ' Close the file
                fs.Close()
                Return ret
            End If
        Catch ex As Exception
            If Not fs Is Nothing Then fs.Close()
            Throw New Exception("Pickle error. " & ex.Message)
        End Try
    End Function

    'Serialize/Pickle object to a file.
    Public Sub PickleToXml(obj As Object, xmlType As Type, pickle As String)
        Dim ser As New XmlSerializer(xmlType)
        Dim fs As FileStream
        Try
            fs = New FileStream(pickle, FileMode.Create, FileAccess.Write, FileShare.Read)
            ser.Serialize(fs, obj)
            fs.Close()
        Catch ex As Exception
            If Not fs Is Nothing Then fs.Close()
            Throw New Exception("Pickle error. " & ex.Message)
        End Try

    End Sub

    'Deserialize/Unpickle object from file
    Public Function PickleFromXml(pickle As String, xmlType As Type, Optional ByVal [default] As Object = Nothing) As Object
        'Return if file doesn't exist.
        Dim fs As FileStream
        Try
            ' Mirrors PickleFromFile: a missing file returns the default, and other failures raise
            ' a Pickle error.
            If Not File.Exists(pickle) Then
                Return [default]
            Else
                fs = New FileStream(pickle, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim ser As New XmlSerializer(xmlType)
                Dim ret = ser.Deserialize(fs)
                fs.Close()
                Return ret
            End If
        Catch ex As Exception
            If Not fs Is Nothing Then fs.Close()
            Throw New Exception("Pickle error. " & ex.Message)
        End Try
    End Function

    ' Function for converting a Generic class into XML serialized string
    Public Function SerializeClass(Of T)(ByVal Obj As Object) As String

        ' The type argument T, not Obj's runtime type, decides the XML shape.
        Dim serializer As New XmlSerializer(GetType(T))
        Using mem As New MemoryStream
            serializer.Serialize(mem, Obj)
            mem.Flush()
            ' Rewinds after writing, because the reader would otherwise start at the end and
            ' return nothing.
            mem.Seek(0, SeekOrigin.Begin)
            Using memreader As StreamReader = New StreamReader(mem)
                Return memreader.ReadToEnd
            End Using

        End Using

    End Function

    ' Function for converting an XML serialized Generic class back to a Generic class object
    Public Function DeSerializeClass(Of T)(Xml As String) As T

        Dim serializer As New XmlSerializer(GetType(T))
        ' The string is re-encoded as UTF-8 bytes so that XmlSerializer can read it as a stream.
        Using mem As New MemoryStream(Encoding.UTF8.GetBytes(Xml))
            Return serializer.Deserialize(mem)
        End Using

    End Function

End Module
''' <summary>
''' Lets PickleFromFile make only plain data: value types, strings, arrays and the framework's
''' collections of them, and types from outside the framework (the caller's own). Any other
''' framework type, such as one whose deserialization runs code, is refused.
''' </summary>
Friend Class PickleBinder
    Inherits SerializationBinder

    Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
        ' Passing True makes GetType throw for an unknown type instead of returning Nothing.
        Dim t = Reflection.Assembly.Load(assemblyName).GetType(typeName, True)
        If Not Allowed(t) Then Throw New SerializationException("Type not allowed: " & typeName)
        Return t
    End Function

    Private Shared Function Allowed(t As Type) As Boolean
        ' Arrays are judged by their element type. For example, Integer()() reduces to Integer()
        ' and then to Integer, which is a value type and is allowed.
        If t.IsArray Then Return Allowed(t.GetElementType)
        ' A generic type is refused if any of its type arguments is refused. List(Of String)
        ' passes, while a Dictionary whose value type is refused fails.
        If t.IsGenericType AndAlso Not t.GetGenericArguments.All(AddressOf Allowed) Then Return False
        ' Value types and the two collection namespaces pass from any assembly. Otherwise a type
        ' passes only if its assembly is neither in the global assembly cache nor the core
        ' library.
        Return t.IsValueType OrElse t Is GetType(String) OrElse t.Namespace = "System.Collections" OrElse t.Namespace = "System.Collections.Generic" OrElse
            Not (t.Assembly.GlobalAssemblyCache OrElse t.Assembly Is GetType(Object).Assembly)
    End Function
End Class
''' <summary>
''' A Dictionary that XmlSerializer can handle, written as a Dictionary root element holding item
''' elements, each with a key and a value child.
''' </summary>
<System.Serializable(), System.Xml.Serialization.XmlRoot("Dictionary")> _
Public Class SerializableDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)
    Implements System.Xml.Serialization.IXmlSerializable

    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        Dim keySerializer As New System.Xml.Serialization.XmlSerializer(GetType(TKey))
        Dim valueSerializer As New System.Xml.Serialization.XmlSerializer(GetType(TValue))

        ' An empty Dictionary element has no end tag. Reading past it and returning early keeps
        ' the reader positioned correctly for whatever follows.
        Dim wasEmpty As Boolean = reader.IsEmptyElement
        reader.Read()

        If wasEmpty Then Exit Sub

        ' Loops until the root's end tag, reading one item per pass.
        While reader.NodeType <> XmlNodeType.EndElement
            reader.ReadStartElement("item")

            reader.ReadStartElement("key")
            Dim key As TKey = DirectCast(keySerializer.Deserialize(reader), TKey)
            reader.ReadEndElement()

            reader.ReadStartElement("value")
            Dim value As TValue = DirectCast(valueSerializer.Deserialize(reader), TValue)
            reader.ReadEndElement()

            ' Add throws on a repeated key, so XML holding the same key twice fails to load.
            Me.Add(key, value)

            reader.ReadEndElement()
            ' Skips whitespace between items so the loop test sees the next item or the end tag.
            reader.MoveToContent()
        End While
        ' Consumes the root's end tag so the calling serializer resumes after this element.
        reader.ReadEndElement()
    End Sub

    ''' <summary>
    ''' The caller writes the root element, so only items are written here. Each key and value is
    ''' wrapped in its type's own element, for example a string element inside key.
    ''' </summary>
    Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        Dim keySerializer As New System.Xml.Serialization.XmlSerializer(GetType(TKey))
        Dim valueSerializer As New System.Xml.Serialization.XmlSerializer(GetType(TValue))

        For Each key As TKey In Me.Keys
            writer.WriteStartElement("item")

            writer.WriteStartElement("key")
            keySerializer.Serialize(writer, key)
            writer.WriteEndElement()

            writer.WriteStartElement("value")
            Dim value As TValue = Me(key)
            valueSerializer.Serialize(writer, value)
            writer.WriteEndElement()

            writer.WriteEndElement()
        Next
    End Sub
End Class
Module INIHelper
    ''' <summary>
    ''' ANSI Win32 INI-file functions, so section, key and value text pass through the system code
    ''' page.
    ''' </summary>
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" _
    Alias "GetPrivateProfileStringA" (ByVal lpApplicationName _
    As String, ByVal lpKeyName As String, ByVal lpDefault As _
    String, ByVal lpReturnedString As System.Text.StringBuilder, _
    ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32" _
   Alias "WritePrivateProfileStringA" (ByVal lpApplicationName _
   As String, ByVal lpKeyName As String, ByVal lpString As _
   String, ByVal lpFileName As String) As Integer

    Public Function INIRead(strINIFile As String, strSection As String, strItem As String, strDefault As String) As String
        ' Values longer than about 255 characters are truncated by the API to fit this buffer.
        Dim strTemp As New System.Text.StringBuilder(256)
        ' The API returns the number of characters copied. Zero means an empty value, or a missing
        ' key with an empty default, and strDefault is returned in that case.
        If GetPrivateProfileString(strSection, strItem, strDefault, strTemp, strTemp.Capacity, strINIFile) = 0 Then
            Debug.WriteLine(System.Runtime.InteropServices.Marshal.GetLastWin32Error())
            Return strDefault
        End If

        Return strTemp.ToString
    End Function

    ''' <summary>
    ''' Returns True when the API reports success, which it signals with a nonzero result.
    ''' </summary>
    Public Function INIWrite(strINIFile As String, strSection As String, strItem As String, strItemValue As String) As Boolean

        If WritePrivateProfileString(strSection, strItem, strItemValue, strINIFile) = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

End Module

Module FingerprintHelper
    ''' <summary>
    ''' Joins several templates into one byte array. The first template is kept whole, header
    ''' included, and each later template contributes only the bytes after its 26-byte header.
    ''' </summary>
    Public Function MergeAnsi378Templates(Templates As Byte()()) As Byte()
        'concatenate templates into one long one.

        Dim NewSize As Int32
        Dim HeaderSize As Int32 = 26

        Dim Count As Int32
        Dim index As Int32
        Dim Bytes As Byte()

        ' The total size is every template's body plus one header. For inputs of 100 and 80 bytes
        ' this is 74 + 54 + 26 = 154. An empty input gives a 26-byte zero array.
        For Each Template In Templates
            NewSize += Template.Length - HeaderSize
        Next
        NewSize += HeaderSize

        ReDim Bytes(NewSize - 1)

        For Each t In Templates
            If Count = 0 Then
                ' Byte 24 of the result receives the number of templates, so there can be at most
                ' 255 of them. Bytes 8 and 9 receive the total length as encoded by
                ' Common.EncodeNumber.
                Array.Copy(t, Bytes, t.Length)
                'set total number of views for this template to the number of merged templates to merge in.
                Bytes(24) = Templates.Length
                Array.Copy(Common.EncodeNumber(NewSize, 2, True), 0, Bytes, 8, 2)
                index += t.Length
            Else
                ' In the example, bytes 26 to 79 of the second template land at offsets 100 to
                ' 153.
                Array.Copy(t, HeaderSize, Bytes, index, t.Length - HeaderSize)
                ' The second byte of each appended block gets its position in the list shifted
                ' left four bits. The second template gets 16, the third gets 32, and the value
                ' must still fit in a byte.
                Bytes(index + 1) = (Count << 4)
                index += (t.Length - HeaderSize)
            End If
            Count += 1
        Next

        Return Bytes
    End Function
End Module
