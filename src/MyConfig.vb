' Keeps application settings in two shared, case-insensitive dictionaries. The built-in one holds
' fixed product and machine values plus one default profile. The config one is loaded from an XML
' file beside the executable and overrides built-in entries that have the same key and the same
' runtime type. Strings, integers, doubles, booleans, lists and nested dictionaries are turned
' into XML elements carrying a "type" attribute and back again by mutually recursive converters.
' After loading, a post-processor drops or repairs profiles and puts a fresh default profile first
' in the list. Typed getters return empty string, 0, False or Nothing on a missing key or a type
' mismatch, and the current profile dictionary is cached and handed out by reference.
Imports System.IO

''' <summary>
''' Every member is Shared, so callers use the class without creating instances, and its state lasts
''' as long as the process.
''' </summary>
Public Class MyConfig

    '########################################################################
    ' CONSTANTS

    Private Const MyProducer As String = "Brivetor"
    Private Const MyProductId As String = "PAPOZALIEN2011"
    Private Const MyProductName As String = "Alien"
    ''' <summary>
    ''' Serves as the file's base name, with ".xml" appended, and as the name the root element must
    ''' have for LoadConfigFile to accept the file.
    ''' </summary>
    Private Const MyConfigName As String = "AlienConfig"
    ''' <summary>
    ''' Stored as the built-in ProductVersion and also written into the processing instruction of
    ''' every saved file.
    ''' </summary>
    Private Const MyProductVersion As String = "R2011.0"
    '
    Public Const DefaultProfile_Name As String = "<default>"
    ''' <summary>
    ''' These defaults are used in three places: the built-in default profile, the repairs done by
    ''' CheckAndRecoverProfile, and the fresh default profile the post-processor inserts.
    ''' </summary>
    Private Const DefaultProfile_NumTanks As Integer = 3
    Private Const DefaultProfile_LastLevel As Integer = 10
    Private Const DefaultProfile_ShipPerLevel As Integer = 25
    Private Const DefaultProfile_AstrohelpPresent As Boolean = False

    '########################################################################
    ' VARIABLES
    Private Shared _configSetting As Dictionary(Of String, Object)
    ''' <summary>
    ''' The built-in dictionary decides which keys exist and what runtime type each must have; the
    ''' config dictionary only overrides values of those keys. Both stay Nothing until their Init
    ''' routine runs, and that Nothing test is what makes repeated initialization a no-op.
    ''' </summary>
    Private Shared _builtInSetting As Dictionary(Of String, Object)

    '########################################################################
    ' Core internal sub/function

    Private Shared Function GetMyUserName() As String
        Dim myUserName As String = String.Empty
        myUserName = System.Security.Principal.WindowsIdentity.GetCurrent.Name
        Dim splitted() As String = myUserName.Split("\"c)
        ' A name without a backslash splits into a single element, so it is returned unchanged.
        myUserName = splitted(splitted.GetUpperBound(0))
        Return myUserName
    End Function

    ''' <summary>
    ''' Builds the built-in dictionary once; later calls stop at the guard. Its values are evaluated
    ''' at that first call, so startup path, user name and computer name are not refreshed
    ''' afterwards.
    ''' </summary>
    Private Shared Sub InitBuiltInSetting()
        If _builtInSetting IsNot Nothing Then Exit Sub

        ' created setting is case-insensitive
        _builtInSetting = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        _builtInSetting.Add(KeyName.Producer, MyProducer)
        _builtInSetting.Add(KeyName.ProductId, MyProductId)
        _builtInSetting.Add(KeyName.ProductName, MyProductName)
        _builtInSetting.Add(KeyName.ProductVersion, MyProductVersion)
        ' The startup folder is also where InitConfigSetting and Save look for the XML file.
        _builtInSetting.Add(KeyName.ProductLocation, Application.StartupPath)
        _builtInSetting.Add(KeyName.LocalUserName, GetMyUserName)
        _builtInSetting.Add(KeyName.LocalComputerName, My.Computer.Name)

        _builtInSetting.Add(KeyName.CurrentProfileName, DefaultProfile_Name)
        '
        Dim profileDict As New Dictionary(Of String, Object)
        ' This profile dictionary is created without a comparer, so its keys are case-sensitive,
        ' unlike dictionaries read back from the file.
        profileDict.Add(KeyName.Profile_Name, DefaultProfile_Name)
        profileDict.Add(KeyName.Profile_NumTanks, DefaultProfile_NumTanks)
        profileDict.Add(KeyName.Profile_LastLevel, DefaultProfile_LastLevel)
        profileDict.Add(KeyName.Profile_ShipPerLevel, DefaultProfile_ShipPerLevel)
        profileDict.Add(KeyName.Profile_AstrohelpPresent, DefaultProfile_AstrohelpPresent)
        '
        Dim profilesList As New List(Of Object)
        ' The built-in Profiles list holds just this one profile; GetCurrentProfile falls back to
        ' its item 0 when no configured profile matches.
        profilesList.Add(profileDict)
        _builtInSetting.Add(KeyName.Profiles, profilesList)

    End Sub

    ''' <summary>
    ''' Creates an empty config dictionary first, so a missing or rejected file still leaves a
    ''' usable, empty override set; LoadConfigFile replaces it only on success.
    ''' </summary>
    Private Shared Sub InitConfigSetting()
        If _configSetting IsNot Nothing Then Exit Sub

        ' Case-insensitive keys match the comparer used by dictionaries read from the file, so
        ' "profiles" and "Profiles" address the same entry.
        _configSetting = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' The load result is ignored; failure simply keeps the empty dictionary created above.
        LoadConfigFile(Path.Combine(Application.StartupPath, MyConfigName & ".xml"))
        ' Runs whether or not the load succeeded, so Profiles and CurrentProfileName are present
        ' in the config dictionary once initialization ends.
        InitConfigSettingPostProcessor()

    End Sub

    ''' <summary>
    ''' Returns True only when the file parses, its root element has the expected name and a
    ''' dictionary type attribute, and at least one child yields a usable value. On success the
    ''' parsed dictionary replaces the config dictionary wholesale rather than being merged into it.
    ''' </summary>
    Private Shared Function LoadConfigFile(ByVal cfgFileName As String) As Boolean
        Dim tr As StreamReader
        Try
            ' A missing or locked file returns False and raises nothing. The file is read in the
            ' encoding SaveConfigFile writes it in, unless a byte order mark says otherwise.
            tr = New StreamReader(cfgFileName, System.Text.Encoding.Default)
        Catch ex As Exception
            Return False
        End Try
        '
        Dim xmlDocFromFile As New System.Xml.XmlDocument
        '
        Try
            ' Malformed XML throws here; the reader is closed before returning False, so the file
            ' is not left open.
            xmlDocFromFile.Load(tr)
        Catch ex As Exception
            tr.Close()
            Return False
        End Try
        '
        tr.Close()
        '
        Dim xmlNodeFromFile As Xml.XmlNode = Nothing
        ' A bare name passed to SelectSingleNode matches only a child of the document node, so
        ' this finds the root element only when the root carries exactly that name.
        xmlNodeFromFile = xmlDocFromFile.SelectSingleNode(MyConfigName)
        If xmlNodeFromFile Is Nothing OrElse xmlNodeFromFile.NodeType <> Xml.XmlNodeType.Element Then Return False
        '
        Dim xmlElementFromFile As Xml.XmlElement = DirectCast(xmlNodeFromFile, Xml.XmlElement)
        '
        Dim elementName As String = String.Empty
        ' Returns Nothing when the root lacks type="Dictionary(Of String, Object)"; children with
        ' an unknown or missing type attribute are dropped, so a file whose children are all of
        ' that kind yields Count = 0 and is rejected below.
        Dim fileSetting As Dictionary(Of String, Object) = GetDictionaryFromXmlElement(xmlElementFromFile, elementName)
        '
        If Not String.Equals(elementName, MyConfigName, StringComparison.OrdinalIgnoreCase) _
           OrElse fileSetting Is Nothing OrElse fileSetting.Count = 0 Then
            ' non valid config file, empty or corrupted
            Return False
        Else
            ' The new dictionary was built with a case-insensitive comparer, so key lookups keep
            ' ignoring case after the replacement.
            _configSetting = fileSetting
            Return True
        End If

    End Function

    ''' <summary>
    ''' Rebuilds the whole file from the config dictionary alone. Built-in values are never written,
    ''' so keys that were never set, or were removed by passing Nothing, are simply absent from the
    ''' file.
    ''' </summary>
    Private Shared Function SaveConfigFile(ByVal cfgFileName As String) As Boolean
        Dim xmlDoc As New System.Xml.XmlDocument
        xmlDoc.PreserveWhitespace = False ' don't conserve whitespace for text
        ' first line like <?xml version...?>
        '       <?xml version="1.0" encoding="windows-1252" standalone="no" ?>
        Dim xmlDeclaration As Xml.XmlDeclaration _
            = xmlDoc.CreateXmlDeclaration("1.0", "windows-1252", "no")
        ' The declaration is appended before anything else so that it becomes the document's first
        ' node, as XML requires.
        xmlDoc.AppendChild(xmlDeclaration)
        ' Processing node : First node under root
        '   <?general Brivetor AlienConfig version="R2011.0"?>
        Dim xmlProcessingInstruction As Xml.XmlProcessingInstruction _
            = xmlDoc.CreateProcessingInstruction("general", "Brivetor AlienConfig version=""" & MyProductVersion & """")
        ' The processing instruction follows the declaration and precedes the root element;
        ' LoadConfigFile ignores it, because it selects only the root element.
        xmlDoc.AppendChild(xmlProcessingInstruction)
        ' Main node
        '   <AlienConfig type="...">
        '   <AlienConfig>
        Dim xmlElementRoot As Xml.XmlElement _
            = GetXmlElementFromDictionary(xmlDoc, MyConfigName, _configSetting)
        ' The root is built by the same recursive serializer used for nested dictionaries, so it
        ' carries the dictionary type attribute that LoadConfigFile checks.
        If xmlElementRoot Is Nothing Then Return False
        xmlDoc.AppendChild(xmlElementRoot)
        '
        Dim xmlWriter As Xml.XmlTextWriter = Nothing
        ' Failure to open the file for writing, such as a read-only folder, returns False before
        ' anything is written.
        Try
            ' Open file
            xmlWriter = New Xml.XmlTextWriter(cfgFileName, System.Text.Encoding.Default)
        Catch ex As Exception
            Return False
        End Try
        '
        xmlWriter.Formatting = Xml.Formatting.Indented
        '
        xmlDoc.Save(xmlWriter)
        ' Closing flushes the indented output to disk; every element ends up on its own line.
        xmlWriter.Close()
        Return True
    End Function

    ''' <summary>
    ''' Produces the string written into each element's "type" attribute. Matching is by Type.Name,
    ''' which for generics is only the arity form (Dictionary`2, List`1), so a Dictionary of any two
    ''' type arguments also reports the dictionary marker. Integer is renamed from Int32, while
    ''' Double, Boolean and String keep their own names; GetObjectFromXmlElement compares against
    ''' these same strings.
    ''' </summary>
    Private Shared Function GetCustomTypeNameFromSystemType(ByVal sysType As Type) As String
        'Use "String", serialise as String; Use "Integer", serialise as Integer; 
        'Use is of Object, serialise as proper Type, Use "Dictionary(Of String, Object)", 
        'serialise as Dictionary(Of String, Object)
        If String.Equals(sysType.Name, GetType(Dictionary(Of String, Object)).Name, StringComparison.OrdinalIgnoreCase) Then
            ' The generic marker strings are written to the file verbatim, e.g. type="List(Of
            ' Object)".
            Return "Dictionary(Of String, Object)"
        ElseIf String.Equals(sysType.Name, GetType(List(Of Object)).Name, StringComparison.OrdinalIgnoreCase) Then
            Return "List(Of Object)"
        ElseIf String.Equals(sysType.Name, GetType(Integer).Name, StringComparison.OrdinalIgnoreCase) Then
            Return "Integer"
        Else
            ' For other types the bare Type.Name is used, e.g. a Double gives "Double" and a
            ' String gives "String".
            Return sysType.Name
        End If
    End Function

    ''' <summary>
    ''' Reverses the three special names back to types; all other names are passed to Type.GetType.
    ''' </summary>
    Private Shared Function GetSystemTypeFromCustomTypeName(ByVal customTypeName As String) As Type
        If String.Equals(customTypeName, "Dictionary(Of String, Object)", StringComparison.OrdinalIgnoreCase) Then
            Return GetType(Dictionary(Of String, Object))
        ElseIf String.Equals(customTypeName, "List(Of Object)", StringComparison.OrdinalIgnoreCase) Then
            Return GetType(List(Of Object))
        ElseIf String.Equals(customTypeName, "Integer", StringComparison.OrdinalIgnoreCase) Then
            Return GetType(Integer)
        Else
            ' Type.GetType resolves only namespace-qualified names such as "System.Double"; a bare
            ' "Double" returns Nothing.
            Return System.Type.GetType(customTypeName)
        End If
    End Function

    ''' <summary>
    ''' Parses a serialized dictionary from a string. itemName is cleared first, so every failure
    ''' path returns Nothing together with an empty name.
    ''' </summary>
    Private Shared Function GetDictionaryFromXmlString(ByVal xmlString As String, _
                                                       ByRef itemName As String) As Dictionary(Of String, Object)
        itemName = String.Empty
        Dim xmlDoc As New System.Xml.XmlDocument
        Try
            ' Assigning InnerXml throws on malformed markup, which is turned into a Nothing
            ' result.
            xmlDoc.InnerXml = xmlString
        Catch ex As Exception
            Return Nothing
        End Try
        '
        Dim xmlNode As System.Xml.XmlNode = xmlDoc.ChildNodes.Item(0)
        ' Only the first child node is examined, so a string that starts with an XML declaration
        ' or a comment is rejected even when a valid element follows.
        If xmlNode Is Nothing OrElse xmlNode.NodeType <> Xml.XmlNodeType.Element Then Return Nothing
        ' Deserialize
        Dim xmlElement As System.Xml.XmlElement = DirectCast(xmlNode, Xml.XmlElement)
        Return GetDictionaryFromXmlElement(xmlElement, itemName)
    End Function

    ''' <summary>
    ''' Inverse of GetDictionaryFromXmlString, using a scratch document. For example, {"A": 1} named
    ''' "X" gives &lt;X type="Dictionary(Of String, Object)"&gt;&lt;A
    ''' type="Integer"&gt;1&lt;/A&gt;&lt;/X&gt;.
    ''' </summary>
    Private Shared Function GetXmlStringFromDictionary(ByVal itemDict As Dictionary(Of String, Object), _
                                                       ByVal itemName As String) As String
        Dim xmlDoc As New System.Xml.XmlDocument
        '
        Dim xmlElement As System.Xml.XmlElement = GetXmlElementFromDictionary(xmlDoc, itemName, itemDict)
        If xmlElement Is Nothing Then Return Nothing
        ' OuterXml is only the element's own markup, with no XML declaration.
        Return xmlElement.OuterXml
    End Function

    ''' <summary>
    ''' myName is set to the tag name even when the type check then fails. Text, comment and
    ''' whitespace nodes among the children are skipped; only child elements become entries.
    ''' </summary>
    Private Shared Function GetDictionaryFromXmlElement(ByVal xmlItem As System.Xml.XmlElement, _
                                                        ByRef myName As String) As Dictionary(Of String, Object)
        ' xmlItem is <MyItem type="Dictionary(Of String, Object)"> ... </MyItem>
        myName = xmlItem.Name
        ' check item type
        Dim xmlAttr As System.Xml.XmlAttribute = xmlItem.Attributes.GetNamedItem("type")
        ' An element with no "type" attribute is not treated as a dictionary.
        If xmlAttr Is Nothing Then Return Nothing
        If Not String.Equals(xmlAttr.Value, GetCustomTypeNameFromSystemType(GetType(Dictionary(Of String, Object))), StringComparison.OrdinalIgnoreCase) Then Return Nothing
        ' Create dictionary and read childs
        Dim myDict As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim xmlNode As System.Xml.XmlNode
        ' Each child's tag name becomes the key and its parsed content the value; nested lists and
        ' dictionaries recurse through GetObjectFromXmlElement.
        For Each xmlNode In xmlItem.ChildNodes
            If xmlNode.NodeType = Xml.XmlNodeType.Element Then
                Dim xmlElement As System.Xml.XmlElement = DirectCast(xmlNode, System.Xml.XmlElement)
                ' Deserialize into object
                Dim objName As String = String.Empty
                Dim objValue As Object = GetObjectFromXmlElement(xmlElement, objName)
                ' Children of unknown type come back as Nothing and are left out. A repeated child
                ' name, compared ignoring case, makes Add throw ArgumentException, and the
                ' exception propagates to the caller.
                If objValue IsNot Nothing Then myDict.Add(objName, objValue)
            End If
        Next
        Return myDict
    End Function

    ''' <summary>
    ''' Always returns an element. A Nothing or empty dictionary gives an element that carries only
    ''' the type attribute. Keys become element names, so each key must be a valid XML name,
    ''' otherwise CreateElement throws.
    ''' </summary>
    Private Shared Function GetXmlElementFromDictionary(ByVal xmlDoc As System.Xml.XmlDocument, _
                                                        ByVal myName As String, _
                                                        ByVal myDict As Dictionary(Of String, Object)) As System.Xml.XmlElement
        ' create element
        Dim xmlElement As System.Xml.XmlElement
        xmlElement = xmlDoc.CreateElement(myName)
        ' create attribute of this dictionary item
        Dim xmlAttr As Xml.XmlAttribute
        xmlAttr = xmlDoc.CreateAttribute("type")
        ' Always writes the dictionary marker here, whatever the runtime type of myDict.
        xmlAttr.Value = GetCustomTypeNameFromSystemType(GetType(Dictionary(Of String, Object)))
        xmlElement.SetAttributeNode(xmlAttr)
        '
        If myDict Is Nothing OrElse myDict.Count = 0 Then Return xmlElement
        ' Serialize each child of the dictionary and append to this element
        Dim childItemName As String
        Dim childItemValue As Object
        Dim childElement As System.Xml.XmlElement
        '
        For Each childItemName In myDict.Keys
            '
            childItemValue = myDict.Item(childItemName)
            ' Each value is serialized under its own key; values of types outside the supported
            ' set still get an element, with their bare type name and no content, and those
            ' elements are dropped again on load.
            childElement = GetXmlElementFromObject(xmlDoc, childItemName, childItemValue)
            If childElement IsNot Nothing Then xmlElement.AppendChild(childElement)
        Next
        '
        Return xmlElement
    End Function

    ''' <summary>
    ''' Every child element becomes a list item in document order, whatever its tag name. Children
    ''' of unknown type are skipped, so the indexes of the items after them shift down by one.
    ''' </summary>
    Private Shared Function GetListFromXmlElement(ByVal xmlItem As System.Xml.XmlElement, _
                                                  ByRef myName As String) As List(Of Object)
        ' xmlItem is <MyItem type="List(Of Object)"> ... </MyItem>
        myName = xmlItem.Name
        ' check item type
        Dim xmlAttr As System.Xml.XmlAttribute = xmlItem.Attributes.GetNamedItem("type")
        ' Returns Nothing when the type attribute is not the list marker.
        If Not String.Equals(xmlAttr.Value, GetCustomTypeNameFromSystemType(GetType(List(Of Object))), StringComparison.OrdinalIgnoreCase) Then Return Nothing
        ' Create list and read childs
        Dim myList As New List(Of Object)
        Dim xmlNode As System.Xml.XmlNode
        For Each xmlNode In xmlItem.ChildNodes
            If xmlNode.NodeType = Xml.XmlNodeType.Element Then
                Dim xmlElement As System.Xml.XmlElement = DirectCast(xmlNode, System.Xml.XmlElement)
                ' Deserialize into object
                Dim objName As String = String.Empty
                Dim objValue As Object = GetObjectFromXmlElement(xmlElement, objName)
                ' The child's tag name, returned in objName, is discarded, because list items have
                ' no keys.
                If objValue IsNot Nothing Then myList.Add(objValue)
            End If
        Next
        Return myList
    End Function

    ''' <summary>
    ''' Serializes a list in order; a Nothing or empty list gives an element that carries only the
    ''' type attribute.
    ''' </summary>
    Private Shared Function GetXmlElementFromList(ByVal xmlDoc As System.Xml.XmlDocument, _
                                                  ByVal myName As String, _
                                                  ByVal myList As List(Of Object)) As System.Xml.XmlElement
        ' create element
        Dim xmlElement As System.Xml.XmlElement
        xmlElement = xmlDoc.CreateElement(myName)
        ' create attribute of this list item
        Dim xmlAttr As Xml.XmlAttribute
        xmlAttr = xmlDoc.CreateAttribute("type")
        xmlAttr.Value = GetCustomTypeNameFromSystemType(GetType(List(Of Object)))
        xmlElement.SetAttributeNode(xmlAttr)
        '
        If myList Is Nothing OrElse myList.Count = 0 Then Return xmlElement
        ' Serialize each child of the list and append to this element
        Dim childItemValue As Object
        Dim childElement As System.Xml.XmlElement
        '
        For Each childItemValue In myList
            '
            childElement = GetXmlElementFromObject(xmlDoc, "Item", childItemValue)
            ' Every item is written under the tag "Item"; since GetListFromXmlElement ignores
            ' child names, any tag would load the same way.
            If childElement IsNot Nothing Then xmlElement.AppendChild(childElement)
        Next
        '
        Return xmlElement
    End Function

    ''' <summary>
    ''' Dispatches on the "type" attribute, compared ignoring case, and returns Nothing for any
    ''' unrecognized marker. Scalars are converted from InnerText with tolerant converters that fall
    ''' back to 0 or False instead of failing.
    ''' </summary>
    Private Shared Function GetObjectFromXmlElement(ByVal xmlItem As System.Xml.XmlElement, _
                                                    ByRef myName As String) As Object
        ' myName is the element name
        myName = xmlItem.Name
        ' Get element attribute
        Dim xmlAttr As System.Xml.XmlAttribute = xmlItem.Attributes.GetNamedItem("type")
        ' An element without a type is unknown too.
        If xmlAttr Is Nothing Then Return Nothing
        ' Depending of attribute, read proper value from element
        If String.Equals(xmlAttr.Value, GetCustomTypeNameFromSystemType(GetType(Integer)), StringComparison.OrdinalIgnoreCase) Then
            ' The text goes through GetObjectAsDouble and is then rounded, e.g. "12" gives 12 and
            ' "3,7" gives 3.7, which rounds to 4.
            Return GetObjectAsInteger(xmlItem.InnerText)
        ElseIf String.Equals(xmlAttr.Value, GetCustomTypeNameFromSystemType(GetType(Double)), StringComparison.OrdinalIgnoreCase) Then
            ' Commas are accepted as decimal separators, e.g. "19,50" gives 19.5; unparseable text
            ' gives 0.
            Return GetObjectAsDouble(xmlItem.InnerText)
        ElseIf String.Equals(xmlAttr.Value, GetCustomTypeNameFromSystemType(GetType(Boolean)), StringComparison.OrdinalIgnoreCase) Then
            ' Only "True" or "False", ignoring case and surrounding spaces, convert as expected;
            ' any other text, including "1", gives False.
            Return GetObjectAsBoolean(xmlItem.InnerText)
        ElseIf String.Equals(xmlAttr.Value, GetCustomTypeNameFromSystemType(GetType(String)), StringComparison.OrdinalIgnoreCase) Then
            ' Strings are returned verbatim, so surrounding whitespace inside the element is
            ' preserved.
            Return xmlItem.InnerText
        ElseIf String.Equals(xmlAttr.Value, GetCustomTypeNameFromSystemType(GetType(List(Of Object))), StringComparison.OrdinalIgnoreCase) Then
            ' Lists and dictionaries recurse, so nesting to any depth round-trips through the same
            ' dispatcher.
            Return GetListFromXmlElement(xmlItem, myName)
        ElseIf String.Equals(xmlAttr.Value, GetCustomTypeNameFromSystemType(GetType(Dictionary(Of String, Object))), StringComparison.OrdinalIgnoreCase) Then
            Return GetDictionaryFromXmlElement(xmlItem, myName)
        Else
            ' Type not found
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Serializes a single value. The element built here is used for scalar types only; the list
    ''' and dictionary branches return a separately built element instead, which sets its own type
    ''' attribute.
    ''' </summary>
    Private Shared Function GetXmlElementFromObject(ByVal xmlDoc As System.Xml.XmlDocument, _
                                                    ByVal myName As String, _
                                                    ByVal obj As Object) As Xml.XmlElement
        ' create element
        Dim xmlElement As System.Xml.XmlElement
        xmlElement = xmlDoc.CreateElement(myName)
        ' Create attribute for its type
        Dim xmlAttr As Xml.XmlAttribute
        xmlAttr = xmlDoc.CreateAttribute("type")
        ' obj.GetType is called with no Nothing test, so obj must not be Nothing.
        xmlAttr.Value = GetCustomTypeNameFromSystemType(obj.GetType)
        xmlElement.SetAttributeNode(xmlAttr)

        ' Write value depending on its type
        If obj.GetType Is GetType(Integer) Then
            ' Integers have no decimal separator, so plain CStr output reads back through
            ' GetObjectAsInteger unchanged, e.g. 25 gives "25".
            xmlElement.InnerText = CStr(obj)
        ElseIf obj.GetType Is GetType(Double) Then
            ' Doubles are formatted with the en-US culture so that the decimal point is always "."
            ' whatever the machine's culture, e.g. 19.5 gives "19.5".
            xmlElement.InnerText = UsFormatDoubleToString(CType(obj, Double))
        ElseIf obj.GetType Is GetType(Boolean) Then
            ' CStr of a Boolean gives "True" or "False", which GetObjectAsBoolean parses back.
            xmlElement.InnerText = CStr(CType(obj, Boolean))
        ElseIf obj.GetType Is GetType(String) Then
            xmlElement.InnerText = CStr(obj)
        ElseIf obj.GetType Is GetType(List(Of Object)) Then
            ' The recursive call replaces the element built above rather than adding to it.
            Return GetXmlElementFromList(xmlDoc, myName, CType(obj, List(Of Object)))
        ElseIf obj.GetType Is GetType(Dictionary(Of String, Object)) Then
            Return GetXmlElementFromDictionary(xmlDoc, myName, CType(obj, Dictionary(Of String, Object)))
        End If

        Return xmlElement
    End Function


    ' en: 19.50 --> Double
    Private Shared Function UsFormatStringToDouble(ByVal usFormatStringDouble As String, ByRef dblNumber As Double) As Boolean
        ' The allowed styles leave out thousands separators and exponents, so "  -19.50 " parses
        ' to -19.5, while "1,000.5" and "1e3" return False with dblNumber set to 0.
        Dim myUSCultureInfo As New System.Globalization.CultureInfo("en-US")
        Return Double.TryParse(usFormatStringDouble, System.Globalization.NumberStyles.AllowLeadingWhite _
                                                 Or System.Globalization.NumberStyles.AllowTrailingWhite _
                                                 Or System.Globalization.NumberStyles.AllowLeadingSign _
                                                 Or System.Globalization.NumberStyles.AllowDecimalPoint, _
                                                 myUSCultureInfo, _
                                                 dblNumber)
    End Function

    ' Double --> en: 19.50
    Private Shared Function UsFormatDoubleToString(ByVal dblNumber As Double) As String
        Dim myUSCultureInfo As New System.Globalization.CultureInfo("en-US")
        ' Uses the default general format with the en-US culture, e.g. 0.25 gives "0.25" and never
        ' "0,25".
        Return dblNumber.ToString(myUSCultureInfo)
    End Function

    ''' <summary>
    ''' Nothing and DBNull map to an empty string. Other values convert through Convert.ChangeType
    ''' with the en-US format provider, so 19.5 gives "19.5"; a value that cannot be converted gives
    ''' an empty string.
    ''' </summary>
    Private Shared Function GetObjectAsString(ByVal obj As Object) As String
        If obj Is Nothing OrElse TypeOf obj Is System.DBNull Then
            Return String.Empty
        End If
        Dim myUSCultureInfo As New System.Globalization.CultureInfo("en-US")
        Try
            ' ChangeType throws for values that do not implement IConvertible; the Catch turns
            ' that into an empty string.
            Return CStr(System.Convert.ChangeType(obj, GetType(String), myUSCultureInfo))
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Converts through GetObjectAsDouble, so strings with commas or trailing text are accepted
    ''' first.
    ''' </summary>
    Private Shared Function GetObjectAsInteger(ByVal obj As Object) As Integer
        Try
            ' CInt rounds to the nearest even integer on ties, e.g. 2.5 gives 2 and 3.5 gives 4. A
            ' Double outside the Integer range overflows, and the Catch returns 0.
            Return CInt(GetObjectAsDouble(obj))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Strings get their own path; any other value goes through Convert.ChangeType. Nothing, DBNull
    ''' and failed conversions all give 0.
    ''' </summary>
    Private Shared Function GetObjectAsDouble(ByVal obj As Object) As Double
        If obj Is Nothing OrElse TypeOf obj Is System.DBNull Then
            Return 0
        End If
        Dim myTypeCode As TypeCode = Type.GetTypeCode(obj.GetType)
        If myTypeCode = TypeCode.String Then
            ' Commas become dots so that both "19,50" and "19.50" read as 19.5; "1,234.5" becomes
            ' "1.234.5", which Val reads as 1.234.
            Dim value As String = CStr(obj).Replace(",", ".")
            ' Val always uses "." and reads only the leading numeric prefix, e.g. "12abc" gives 12
            ' and "abc" gives 0, so this path never throws.
            Return Val(value)
        End If

        Try
            ' Numeric types and Booleans convert directly; a Boolean True gives 1.
            Return CDbl(System.Convert.ChangeType(obj, GetType(Double)))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Nothing, DBNull and failed conversions give False. Strings must be "True" or "False",
    ''' ignoring case, while numbers give True when they are nonzero.
    ''' </summary>
    Private Shared Function GetObjectAsBoolean(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse TypeOf obj Is System.DBNull Then
            Return False
        End If
        Try
            ' A string such as "yes" or "1" throws inside ChangeType and ends up as False.
            Return CBool(System.Convert.ChangeType(obj, GetType(Boolean)))
        Catch ex As Exception
            Return False
        End Try
    End Function

    '########################################################################
    ' Properties (Exposed to other modules)

    ' Init my config object, should be called once at application startup
    Public Shared Sub Init()
        ' Init internal data structure
        InitBuiltInSetting()
        ' Both routines are guarded, so Init is safe to call repeatedly; RootSettingSetKey calls
        ' it on every call.
        InitConfigSetting()
    End Sub

    ''' <summary>
    ''' Writes to the same path that InitConfigSetting reads from; the Boolean result of
    ''' SaveConfigFile is discarded.
    ''' </summary>
    Public Shared Sub Save()
        SaveConfigFile(Path.Combine(Application.StartupPath, MyConfigName & ".xml"))
    End Sub

    ' set a value of a setting key
    Public Shared Function RootSettingSetKey(ByVal keyName As String, ByVal keyValue As Object) As Boolean
        ' Makes sure both dictionaries exist before the key and type checks below use them.
        Init()

        ' only settingKey that exists in the built-in setting can be set
        If _builtInSetting.ContainsKey(keyName) = False Then Return False

        ' if value = nothing then remove key from config dictionnary (and use default setting)
        If keyValue Is Nothing Then
            ' Removing the override makes RootSettingGetKey return the built-in value again;
            ' removing a key that is absent still returns True.
            If _configSetting.ContainsKey(keyName) Then _configSetting.Remove(keyName)
            Return True
        End If

        ' only set key to the same type
        If keyValue.GetType IsNot _builtInSetting.Item(keyName).GetType Then Return False

        ' set key value
        If _configSetting.ContainsKey(keyName) Then
            ' Reaching here means keyValue's runtime type equals the built-in value's type
            ' exactly, with no conversion attempted; for example, CurrentProfileName accepts a
            ' String, while an Integer 5 was refused above. An existing entry keeps the key casing
            ' it was first stored with.
            _configSetting.Item(keyName) = keyValue
            Return True
        Else
            _configSetting.Add(keyName, keyValue)
            Return True
        End If
    End Function

    ' get a value of a setting key
    Public Shared Function RootSettingGetKey(ByVal keyName As String, ByRef keyValue As Object) As Boolean
        ' Initializes lazily, so the getters work even when Init was never called.
        InitBuiltInSetting()
        InitConfigSetting()

        ' initialize value to return
        keyValue = Nothing

        ' only settingKey that exists in the built-in setting can be get
        If _builtInSetting.ContainsKey(keyName) = False Then Return False

        ' key exists in config dictionnary ?
        If _configSetting.ContainsKey(keyName) Then
            ' key has the same type ?
            If _configSetting.Item(keyName).GetType IsNot _builtInSetting.Item(keyName).GetType Then Return False
            ' A config value overrides only when its exact type matches; on a mismatch the method
            ' returns False above with keyValue Nothing and does not fall back to the built-in
            ' value.
            keyValue = _configSetting.Item(keyName)
            Return True
        Else
            ' key not present in config dictionnary, so use value from built-in dictionary
            keyValue = _builtInSetting.Item(keyName)
            ' Keys never overridden, or removed by setting Nothing, read their built-in value,
            ' e.g. CurrentProfileName falls back to "<default>".
            Return True
        End If
    End Function

    ''' <summary>
    ''' Typed getters all follow one pattern: a key that is unknown or has the wrong exact type
    ''' gives a neutral value (empty string, 0, False or Nothing) instead of an error. An Integer
    ''' value is not widened for the Double getter.
    ''' </summary>
    Public Shared Function RootSettingGetKeyAsString(ByVal keyName As String) As String
        Dim obj As Object = Nothing
        If Not RootSettingGetKey(keyName, obj) Then Return String.Empty
        If obj.GetType IsNot GetType(String) Then Return String.Empty
        Return CStr(obj)
    End Function

    ''' <summary>
    ''' Every built-in value set up in InitBuiltInSetting is a String or a List, so with those keys
    ''' the Integer, Double, Boolean and Dictionary root getters return their neutral value.
    ''' </summary>
    Public Shared Function RootSettingGetKeyAsInteger(ByVal keyName As String) As Integer
        Dim obj As Object = Nothing
        If Not RootSettingGetKey(keyName, obj) Then Return 0
        If obj.GetType IsNot GetType(Integer) Then Return 0
        Return CInt(obj)
    End Function

    Public Shared Function RootSettingGetKeyAsDouble(ByVal keyName As String) As Double
        Dim obj As Object = Nothing
        If Not RootSettingGetKey(keyName, obj) Then Return 0
        If obj.GetType IsNot GetType(Double) Then Return 0
        Return CDbl(obj)
    End Function

    Public Shared Function RootSettingGetKeyAsBoolean(ByVal keyName As String) As Boolean
        Dim obj As Object = Nothing
        If Not RootSettingGetKey(keyName, obj) Then Return False
        If obj.GetType IsNot GetType(Boolean) Then Return False
        Return CBool(obj)
    End Function

    ''' <summary>
    ''' The list returned is the one stored in the dictionary, not a copy, so changes to it change
    ''' the configuration; Save writes it when it is the config dictionary's list.
    ''' </summary>
    Public Shared Function RootSettingGetKeyAsList(ByVal keyName As String) As List(Of Object)
        Dim obj As Object = Nothing
        If Not RootSettingGetKey(keyName, obj) Then Return Nothing
        If obj.GetType IsNot GetType(List(Of Object)) Then Return Nothing
        Return CType(obj, List(Of Object))
    End Function

    Public Shared Function RootSettingGetKeyAsDictionary(ByVal keyName As String) As Dictionary(Of String, Object)
        Dim obj As Object = Nothing
        If Not RootSettingGetKey(keyName, obj) Then Return Nothing
        If obj.GetType IsNot GetType(Dictionary(Of String, Object)) Then Return Nothing
        Return CType(obj, Dictionary(Of String, Object))
    End Function

    ' set a value for key inside a user dictionary
    Public Shared Function UserDictSetKey(ByVal userDict As Dictionary(Of String, Object), _
                                          ByVal keyName As String, _
                                          ByVal keyValue As Object) As Boolean
        ' if value = nothing then remove key from user dict
        If keyValue Is Nothing Then
            ' Passing Nothing removes the key and still returns True when the key was absent.
            If userDict.ContainsKey(keyName) Then userDict.Remove(keyName)
            Return True
        End If

        ' set key value
        If userDict.ContainsKey(keyName) Then
            ' Key matching follows userDict's own comparer: dictionaries read from the file ignore
            ' case, while the profile dictionaries built in code are case-sensitive.
            userDict.Item(keyName) = keyValue
            Return True
        Else
            userDict.Add(keyName, keyValue)
            Return True
        End If

    End Function


    ' get a value of a key inside a user dictionary
    Public Shared Function UserDictGetKey(ByVal userDict As Dictionary(Of String, Object), _
                                          ByVal keyName As String, _
                                          ByRef keyValue As Object) As Boolean
        ' A missing key gives False with keyValue set to Nothing; the typed wrappers below turn
        ' that into their neutral value.
        If userDict.ContainsKey(keyName) Then
            keyValue = userDict.Item(keyName)
            Return True
        Else
            keyValue = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' Requires the exact type, e.g. a Name stored as Integer 5 gives an empty string rather than
    ''' "5".
    ''' </summary>
    Public Shared Function UserDictGetKeyAsString(ByVal userDict As Dictionary(Of String, Object), _
                                                  ByVal keyName As String) As String
        Dim obj As Object = Nothing
        If Not UserDictGetKey(userDict, keyName, obj) Then Return String.Empty
        If obj.GetType IsNot GetType(String) Then Return String.Empty
        Return CStr(obj)
    End Function

    Public Shared Function UserDictGetKeyAsInteger(ByVal userDict As Dictionary(Of String, Object), _
                                                   ByVal keyName As String) As Integer
        Dim obj As Object = Nothing
        If Not UserDictGetKey(userDict, keyName, obj) Then Return 0
        If obj.GetType IsNot GetType(Integer) Then Return 0
        Return CInt(obj)
    End Function

    Public Shared Function UserDictGetKeyAsDouble(ByVal userDict As Dictionary(Of String, Object), _
                                                  ByVal keyName As String) As Double
        Dim obj As Object = Nothing
        If Not UserDictGetKey(userDict, keyName, obj) Then Return 0
        If obj.GetType IsNot GetType(Double) Then Return 0
        Return CDbl(obj)
    End Function

    Public Shared Function UserDictGetKeyAsBoolean(ByVal userDict As Dictionary(Of String, Object), _
                                                   ByVal keyName As String) As Boolean
        Dim obj As Object = Nothing
        If Not UserDictGetKey(userDict, keyName, obj) Then Return False
        If obj.GetType IsNot GetType(Boolean) Then Return False
        Return CBool(obj)
    End Function

    Public Shared Function UserDictGetKeyAsList(ByVal userDict As Dictionary(Of String, Object), _
                                                ByVal keyName As String) As List(Of Object)
        Dim obj As Object = Nothing
        If Not UserDictGetKey(userDict, keyName, obj) Then Return Nothing
        If obj.GetType IsNot GetType(List(Of Object)) Then Return Nothing
        Return CType(obj, List(Of Object))
    End Function

    Public Shared Function UserDictGetKeyAsDictionary(ByVal userDict As Dictionary(Of String, Object), _
                                                      ByVal keyName As String) As Dictionary(Of String, Object)
        Dim obj As Object = Nothing
        If Not UserDictGetKey(userDict, keyName, obj) Then Return Nothing
        If obj.GetType IsNot GetType(Dictionary(Of String, Object)) Then Return Nothing
        Return CType(obj, Dictionary(Of String, Object))
    End Function

    ' get an item inside a user list
    Public Shared Function UserListGetItem(ByVal userList As List(Of Object), _
                                           ByVal itemIndex As Integer, _
                                           ByRef itemValue As Object) As Boolean
        ' itemValue is cleared first so every False result comes with Nothing.
        itemValue = Nothing
        ' An index at or beyond Count gives False instead of throwing.
        If itemIndex >= userList.Count Then Return False
        itemValue = userList.Item(itemIndex)
        Return True
    End Function

    ''' <summary>
    ''' Typed list getters follow the same neutral-value pattern as the dictionary getters, keyed by
    ''' position instead of name.
    ''' </summary>
    Public Shared Function UserListGetItemAsString(ByVal userList As List(Of Object), _
                                                   ByVal itemIndex As Integer) As String
        Dim obj As Object = Nothing
        If Not UserListGetItem(userList, itemIndex, obj) Then Return String.Empty
        If obj.GetType IsNot GetType(String) Then Return String.Empty
        Return CStr(obj)
    End Function

    Public Shared Function UserListGetItemAsInteger(ByVal userList As List(Of Object), _
                                                   ByVal itemIndex As Integer) As Integer
        Dim obj As Object = Nothing
        If Not UserListGetItem(userList, itemIndex, obj) Then Return 0
        If obj.GetType IsNot GetType(Integer) Then Return 0
        Return CInt(obj)
    End Function

    Public Shared Function UserListGetItemAsDouble(ByVal userList As List(Of Object), _
                                                   ByVal itemIndex As Integer) As Double
        Dim obj As Object = Nothing
        If Not UserListGetItem(userList, itemIndex, obj) Then Return 0
        If obj.GetType IsNot GetType(Double) Then Return 0
        Return CDbl(obj)
    End Function

    Public Shared Function UserListGetItemAsBoolean(ByVal userList As List(Of Object), _
                                                   ByVal itemIndex As Integer) As Boolean
        Dim obj As Object = Nothing
        If Not UserListGetItem(userList, itemIndex, obj) Then Return False
        If obj.GetType IsNot GetType(Boolean) Then Return False
        Return CBool(obj)
    End Function

    Public Shared Function UserListGetItemAsList(ByVal userList As List(Of Object), _
                                                 ByVal itemIndex As Integer) As List(Of Object)
        Dim obj As Object = Nothing
        If Not UserListGetItem(userList, itemIndex, obj) Then Return Nothing
        If obj.GetType IsNot GetType(List(Of Object)) Then Return Nothing
        Return CType(obj, List(Of Object))
    End Function

    Public Shared Function UserListGetItemAsDictionary(ByVal userList As List(Of Object), _
                                                       ByVal itemIndex As Integer) As Dictionary(Of String, Object)
        Dim obj As Object = Nothing
        If Not UserListGetItem(userList, itemIndex, obj) Then Return Nothing
        If obj.GetType IsNot GetType(Dictionary(Of String, Object)) Then Return Nothing
        Return CType(obj, Dictionary(Of String, Object))
    End Function

    ''' <summary>
    ''' Returns False when the caller should drop the profile. On True, the dictionary may have been
    ''' changed in place: out-of-range counts are reset, missing counts are added with their default
    ''' values and a missing AstrohelpPresent is added as False.
    ''' </summary>
    Public Shared Function CheckAndRecoverProfile(ByVal objProfile As Object) As Boolean
        ' Checks run in order and repair in place as they go, so a profile rejected by a later
        ' check may already have had keys added or reset.
        Dim itemValue As Object

        ' is it a dictionary
        If TypeOf objProfile IsNot Dictionary(Of String, Object) Then
            ' something is wrong with this profile (or its type)
            Return False
        End If
        ' The cast gives a reference to the same dictionary, so the repairs below change the
        ' profile inside the caller's list.
        Dim profileDict As Dictionary(Of String, Object) = DirectCast(objProfile, Dictionary(Of String, Object))

        ' check if mandatory key are present, otherwise remove this profile from list
        If profileDict.ContainsKey(KeyName.Profile_Name) = False Then Return False


        Dim numLevel As Integer
        Dim numTanks As Integer

        ' check profile name, otherwise remove this profile from list
        itemValue = profileDict.Item(KeyName.Profile_Name)
        ' The name must be a String; an Integer name is not converted and the profile is dropped.
        If TypeOf itemValue IsNot String Then Return False
        Dim profileName As String = CStr(itemValue).Trim
        If profileName = String.Empty Then Return False

        ' check num of tanks; a missing count is added with its default value
        If profileDict.ContainsKey(KeyName.Profile_NumTanks) = False Then profileDict.Add(KeyName.Profile_NumTanks, DefaultProfile_NumTanks)
        itemValue = profileDict.Item(KeyName.Profile_NumTanks)
        ' The count must already be an Integer, which GetObjectFromXmlElement produces only for
        ' type="Integer"; a Double 3.0 or a String "3" makes the whole profile invalid.
        If TypeOf itemValue IsNot Integer Then Return False
        numTanks = CInt(itemValue)
        ' The valid range is 1 to 100 inclusive. For example, NumTanks 0 or 101 becomes
        ' DefaultProfile_NumTanks (3).
        If numTanks < 1 Or numTanks > 100 Then
            ' set valid values
            numTanks = DefaultProfile_NumTanks
            profileDict.Item(KeyName.Profile_NumTanks) = numTanks
        End If

        ' check num of levels
        If profileDict.ContainsKey(KeyName.Profile_LastLevel) = False Then profileDict.Add(KeyName.Profile_LastLevel, DefaultProfile_LastLevel)
        itemValue = profileDict.Item(KeyName.Profile_LastLevel)
        If TypeOf itemValue IsNot Integer Then Return False
        numLevel = CInt(itemValue)
        ' Uses the same 1 to 100 range; for example, LastLevel 0 becomes 10.
        If numLevel < 1 Or numLevel > 100 Then
            ' set valid values
            numLevel = DefaultProfile_LastLevel
            profileDict.Item(KeyName.Profile_LastLevel) = numLevel
        End If

        ' check ship per level
        If profileDict.ContainsKey(KeyName.Profile_ShipPerLevel) = False Then profileDict.Add(KeyName.Profile_ShipPerLevel, DefaultProfile_ShipPerLevel)
        itemValue = profileDict.Item(KeyName.Profile_ShipPerLevel)
        If TypeOf itemValue IsNot Integer Then Return False
        Dim shipPerLevel As Integer = CInt(itemValue)
        ' Uses the same range again; for example, ShipPerLevel 250 becomes 25.
        If shipPerLevel < 1 Or shipPerLevel > 100 Then
            ' set valid values
            shipPerLevel = DefaultProfile_ShipPerLevel
            profileDict.Item(KeyName.Profile_ShipPerLevel) = shipPerLevel
        End If

        ' AstrohelpPresent key must be present, init to false
        If profileDict.ContainsKey(KeyName.Profile_AstrohelpPresent) = False Then
            profileDict.Add(KeyName.Profile_AstrohelpPresent, False)
        End If
        ' check astrohelpPresent
        itemValue = profileDict.Item(KeyName.Profile_AstrohelpPresent)
        ' The flag must be a real Boolean; a value stored as a String makes the profile invalid.
        If TypeOf itemValue IsNot Boolean Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Runs once, right after the load attempt. It drops invalid profiles and any stored
    ''' "&lt;default&gt;" profile, inserts a fresh default profile at index 0, and resets
    ''' CurrentProfileName to "&lt;default&gt;" when no remaining profile carries that name.
    ''' </summary>
    Private Shared Sub InitConfigSettingPostProcessor()
        Dim itemValue As Object

        ' choose the current profile by its name
        Dim currentProfileName As String = DefaultProfile_Name
        If _configSetting.ContainsKey(KeyName.CurrentProfileName) Then
            ' When the file has no CurrentProfileName, "<default>" is used; because stored
            ' "<default>" profiles are removed before the name match, foundCurrentProfile then
            ' stays False.
            currentProfileName = CStr(_configSetting.Item(KeyName.CurrentProfileName))
        End If
        Dim foundCurrentProfile As Boolean = False

        ' check profile, one at a time, and ensure <default> item is present
        Dim profilesList As List(Of Object) = Nothing
        Dim defaultProfileDict As Dictionary(Of String, Object) = Nothing

        ' clean the profile list from invalid data
        If _configSetting.ContainsKey(KeyName.Profiles) Then
            ' break if object is not a list
            itemValue = _configSetting.Item(KeyName.Profiles)
            ' When Profiles is not a list, cleanup is skipped, profilesList stays Nothing, and the
            ' bad value is replaced by a new list holding only the default profile.
            If TypeOf itemValue IsNot List(Of Object) Then GoTo ENSURE_DEFAULT_PROFILE
            profilesList = DirectCast(itemValue, List(Of Object))
            '
            ' check each element of profile list
            Dim profileDict As Dictionary(Of String, Object)
            Dim profileName As String
            ' The loop walks a copy, so removing items from the original list does not break the
            ' enumeration; Remove deletes the exact dictionary, because dictionaries compare by
            ' reference.
            For Each itemValue In New List(Of Object)(profilesList)
                If CheckAndRecoverProfile(itemValue) = False Then
                    ' something is wrong with this profile (or its type)
                    ' remove this profile from list
                    profilesList.Remove(itemValue)
                    Continue For
                End If

                profileDict = DirectCast(itemValue, Dictionary(Of String, Object))
                ' CheckAndRecoverProfile has just confirmed that Name is a non-blank String, so
                ' this read gives the stored name, untrimmed.
                profileName = UserDictGetKeyAsString(profileDict, KeyName.Profile_Name)

                ' check if we found the default <default> profile
                If String.Equals(profileName, DefaultProfile_Name, StringComparison.OrdinalIgnoreCase) Then
                    ' this must not be present; update at the end of the procedure
                    profilesList.Remove(itemValue)
                    ' Every stored "<default>" entry is removed, so the list ends up with exactly
                    ' one, built from the current defaults.
                    Continue For
                End If

                ' check if we found the current profile
                If String.Equals(profileName, currentProfileName, StringComparison.OrdinalIgnoreCase) Then
                    ' Duplicate names are all kept; the flag only records that at least one
                    ' profile matches.
                    foundCurrentProfile = True
                End If
            Next
        End If

' Both the normal path and the early exit for a non-list Profiles value continue from here.
ENSURE_DEFAULT_PROFILE:

        ' create empty list if not present
        If profilesList Is Nothing Then
            profilesList = New List(Of Object)
        End If

        ' create default <default> profile
        defaultProfileDict = New Dictionary(Of String, Object)
        ' The dictionary is built without a comparer, so its keys are case-sensitive, unlike
        ' profiles read from the file.
        defaultProfileDict.Add(KeyName.Profile_Name, DefaultProfile_Name)
        defaultProfileDict.Add(KeyName.Profile_NumTanks, DefaultProfile_NumTanks)
        defaultProfileDict.Add(KeyName.Profile_LastLevel, DefaultProfile_LastLevel)
        defaultProfileDict.Add(KeyName.Profile_ShipPerLevel, DefaultProfile_ShipPerLevel)
        defaultProfileDict.Add(KeyName.Profile_AstrohelpPresent, DefaultProfile_AstrohelpPresent)
        '
        ' insert <default> profile at the beginning of the list
        profilesList.Insert(0, defaultProfileDict)

        ' if 'Profiles' key already exists in config then replace current with our new list
        If _configSetting.ContainsKey(KeyName.Profiles) Then
            ' The cleaned list is stored directly, bypassing the type check in RootSettingSetKey.
            _configSetting.Item(KeyName.Profiles) = profilesList
        Else
            _configSetting.Add(KeyName.Profiles, profilesList)
        End If

        ' check current profile name. if not found set current to <default>
        If foundCurrentProfile = False Then
            ' For example, CurrentProfileName "Expert" with no "Expert" profile left after cleanup
            ' becomes "<default>", which always exists at index 0.
            _configSetting.Item(KeyName.CurrentProfileName) = DefaultProfile_Name
        End If
    End Sub

    ''' <summary>
    ''' Searches the root Profiles list and returns the first profile whose Name equals the request,
    ''' ignoring case, or Nothing. Every item is cast to a dictionary, which the post-processor
    ''' guarantees for the config list.
    ''' </summary>
    Public Shared Function GetProfileByName(ByVal requestedProfileName As String) As Dictionary(Of String, Object)
        ' Retrieve profileList
        Dim profilesList As List(Of Object) = RootSettingGetKeyAsList(KeyName.Profiles)
        ' Walk through the profilelist
        For Each itemValue As Object In profilesList
            ' get existing profileDict
            Dim profileDict As Dictionary(Of String, Object) = DirectCast(itemValue, Dictionary(Of String, Object))
            ' check profile name
            Dim profileName As String = UserDictGetKeyAsString(profileDict, KeyName.Profile_Name)
            ' With duplicate names, the earliest profile in the list wins; "<default>" matches
            ' index 0.
            If String.Equals(requestedProfileName, profileName, StringComparison.OrdinalIgnoreCase) Then
                ' profile found
                Return profileDict
            End If
        Next
        ' The returned dictionary is the live list item, so edits to it change the configuration.
        Return Nothing
    End Function

    ''' <summary>
    ''' Same search over a list supplied by the caller, such as a working copy of Profiles; every
    ''' item must be a dictionary.
    ''' </summary>
    Public Shared Function GetProfileByNameFromList(ByVal profileList As List(Of Object), _
                                                    ByVal requestedProfileName As String) As Dictionary(Of String, Object)
        ' Walk through the profilelist
        For Each itemValue As Object In profileList
            ' get existing profileDict
            Dim profileDict As Dictionary(Of String, Object) = DirectCast(itemValue, Dictionary(Of String, Object))
            ' check profile name
            Dim profileName As String = UserDictGetKeyAsString(profileDict, KeyName.Profile_Name)
            ' Matching ignores case, so "DEFAULT" and "default" select the same profile.
            If String.Equals(requestedProfileName, profileName, StringComparison.OrdinalIgnoreCase) Then
                ' profile found
                Return profileDict
            End If
        Next
        ' Nothing means that no profile has the requested name.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns "&lt;default&gt;" unless a name was loaded or set, and an empty string if the stored
    ''' value is not a String.
    ''' </summary>
    Public Shared Function GetCurrentProfileName() As String
        Return RootSettingGetKeyAsString(KeyName.CurrentProfileName)
    End Function

    ''' <summary>
    ''' Caches the profile dictionary selected by GetCurrentProfile. It refers to a dictionary
    ''' inside the Profiles list or to the built-in default profile, never to a copy.
    ''' </summary>
    Private Shared _currentProfileDict As Dictionary(Of String, Object) = Nothing

    ''' <summary>
    ''' Returns the cached profile while its Name still equals the current profile name; otherwise
    ''' it searches the Profiles list again and falls back to the built-in default profile.
    ''' </summary>
    Public Shared Function GetCurrentProfile() As Dictionary(Of String, Object)
        ' check if current profile is valid
        If _currentProfileDict IsNot Nothing Then
            ' Only the name is compared, so a cached dictionary stays in use until the current
            ' profile name changes, e.g. through RootSettingSetKey.
            If String.Equals(GetCurrentProfileName, UserDictGetKeyAsString(_currentProfileDict, KeyName.Profile_Name), StringComparison.OrdinalIgnoreCase) = False Then
                ' current profile cache variable is not valid anymore
                _currentProfileDict = Nothing
            End If
        End If

        If _currentProfileDict Is Nothing Then

            ' build profile from scratch
            Dim currentProfileName As String = RootSettingGetKeyAsString(KeyName.CurrentProfileName)
            ' After initialization this is the config list, whose first item is the default
            ' profile.
            Dim profilesList As List(Of Object) = RootSettingGetKeyAsList(KeyName.Profiles)
            '
            ' get profile dictionary item
            Dim profileDict As Dictionary(Of String, Object) = Nothing
            ' walk through the profilelist
            For Each itemValue As Object In profilesList
                ' Items that are not dictionaries or have no Name are skipped, and profileDict is
                ' reset to Nothing for them at the end of the pass.
                If TypeOf itemValue Is Dictionary(Of String, Object) Then
                    profileDict = DirectCast(itemValue, Dictionary(Of String, Object))
                    ' check if mandatory key is present
                    If profileDict.ContainsKey(KeyName.Profile_Name) Then
                        ' check if we found the current profile
                        If String.Equals(currentProfileName, UserDictGetKeyAsString(profileDict, KeyName.Profile_Name), StringComparison.OrdinalIgnoreCase) Then
                            ' current profile found
                            Exit For
                        End If
                    End If
                End If
                ' not found, reset value
                profileDict = Nothing
            Next

            ' return default profileDictionary from built-in config
            If profileDict Is Nothing Then
                ' Reached when no listed profile has the current name, e.g. when
                ' CurrentProfileName was set to a name that is not in the list. The built-in
                ' default dictionary is returned, so edits to it do not reach the saved file.
                profilesList = UserDictGetKeyAsList(_builtInSetting, KeyName.Profiles)
                ' Item 0 is the only profile in the built-in list.
                profileDict = UserListGetItemAsDictionary(profilesList, 0)
            End If

            ' set cache variable
            _currentProfileDict = profileDict
        End If

        ' return cache variable
        Return _currentProfileDict
    End Function

    ''' <summary>
    ''' Unlike RootSettingSetKey, any key and any value type are accepted, because there is no
    ''' built-in schema for profile contents. Changes go straight into the live profile dictionary,
    ''' so Save persists them when that dictionary belongs to the config list.
    ''' </summary>
    Public Shared Function CurrentProfileSetKey(ByVal keyName As String, ByVal keyValue As Object) As Boolean
        ' get current user profile
        Dim profileDict As Dictionary(Of String, Object) = GetCurrentProfile()

        ' if value = nothing then remove key from user dict
        If keyValue Is Nothing Then
            ' Removing a key the profile does not contain still returns True.
            If profileDict.ContainsKey(keyName) Then profileDict.Remove(keyName)
            Return True
        End If

        ' set key value
        If profileDict.ContainsKey(keyName) Then
            profileDict.Item(keyName) = keyValue
            Return True
        Else
            ' New keys follow the profile's own comparer, so on the code-built default profile a
            ' key differing only in case becomes a separate entry.
            profileDict.Add(keyName, keyValue)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Reads from the same cached dictionary that CurrentProfileSetKey writes to, so a value set
    ''' there is visible here at once.
    ''' </summary>
    Public Shared Function CurrentProfileGetKey(ByVal keyName As String, ByRef keyValue As Object) As Boolean
        Dim profileDict As Dictionary(Of String, Object) = GetCurrentProfile()
        ' get value of a key inside currentProfile
        If profileDict.ContainsKey(keyName) Then
            keyValue = profileDict.Item(keyName)
            Return True
        Else
            keyValue = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' Each typed profile getter resolves the current profile and then applies the same exact-type,
    ''' neutral-value pattern as the UserDict getters.
    ''' </summary>
    Public Shared Function CurrentProfileGetKeyAsString(ByVal keyName As String) As String
        Dim profileDict As Dictionary(Of String, Object) = GetCurrentProfile()
        Dim obj As Object = Nothing
        If Not UserDictGetKey(profileDict, keyName, obj) Then Return String.Empty
        If obj.GetType IsNot GetType(String) Then Return String.Empty
        Return CStr(obj)
    End Function

    Public Shared Function CurrentProfileGetKeyAsInteger(ByVal keyName As String) As Integer
        Dim profileDict As Dictionary(Of String, Object) = GetCurrentProfile()
        Dim obj As Object = Nothing
        If Not UserDictGetKey(profileDict, keyName, obj) Then Return 0
        If obj.GetType IsNot GetType(Integer) Then Return 0
        Return CInt(obj)
    End Function

    Public Shared Function CurrentProfileGetKeyAsDouble(ByVal keyName As String) As Double
        Dim profileDict As Dictionary(Of String, Object) = GetCurrentProfile()
        Dim obj As Object = Nothing
        If Not UserDictGetKey(profileDict, keyName, obj) Then Return 0
        If obj.GetType IsNot GetType(Double) Then Return 0
        Return CDbl(obj)
    End Function

    Public Shared Function CurrentProfileGetKeyAsBoolean(ByVal keyName As String) As Boolean
        Dim profileDict As Dictionary(Of String, Object) = GetCurrentProfile()
        Dim obj As Object = Nothing
        If Not UserDictGetKey(profileDict, keyName, obj) Then Return False
        If obj.GetType IsNot GetType(Boolean) Then Return False
        Return CBool(obj)
    End Function

    Public Shared Function CurrentProfileGetKeyAsList(ByVal keyName As String) As List(Of Object)
        Dim profileDict As Dictionary(Of String, Object) = GetCurrentProfile()
        Dim obj As Object = Nothing
        If Not UserDictGetKey(profileDict, keyName, obj) Then Return Nothing
        If obj.GetType IsNot GetType(List(Of Object)) Then Return Nothing
        Return CType(obj, List(Of Object))
    End Function

    Public Shared Function CurrentProfileGetKeyAsDictionary(ByVal keyName As String) As Dictionary(Of String, Object)
        Dim profileDict As Dictionary(Of String, Object) = GetCurrentProfile()
        Dim obj As Object = Nothing
        If Not UserDictGetKey(profileDict, keyName, obj) Then Return Nothing
        If obj.GetType IsNot GetType(Dictionary(Of String, Object)) Then Return Nothing
        Return CType(obj, Dictionary(Of String, Object))
    End Function

    ''' <summary>
    ''' Holds the key strings shared by all lookups. InitBuiltInSetting adds every key of the
    ''' built-in category except UserDocumentPath, so getting or setting that key through the root
    ''' methods returns False.
    ''' </summary>
    Public Class KeyName
        ' Built-in (ReadOnly) Dictionary category
        Public Const Producer As String = "Producer"
        Public Const ProductId As String = "ProductId"
        Public Const ProductName As String = "ProductName"
        Public Const ProductVersion As String = "ProductVersion"
        ' contains directory of application
        Public Const ProductLocation As String = "ProductLocation"
        ' contains application configuration file and user profile directories and files
        Public Const UserDocumentPath As String = "UserDocumentPath"
        ''' <summary>
        ''' User and computer names are captured once, at the first initialization.
        ''' </summary>
        Public Const LocalUserName As String = "LocalUserName"
        Public Const LocalComputerName As String = "LocalComputerName"

        ' Config (ReadWrite) Dictionary category
        Public Const CurrentProfileName As String = "CurrentProfileName"
        Public Const Profiles As String = "Profiles"
        ' Profiles list elements are dictionary
        Public Const Profile_Name As String = "Name"
        ''' <summary>
        ''' These keys live inside each profile dictionary, not at the root; CheckAndRecoverProfile
        ''' enforces their types, and 1 to 100 for the three counts.
        ''' </summary>
        Public Const Profile_NumTanks As String = "NumTanks"
        Public Const Profile_LastLevel As String = "LastLevel"
        Public Const Profile_ShipPerLevel As String = "ShipPerLevel"
        Public Const Profile_AstrohelpPresent As String = "AstrohelpPresent"

    End Class

End Class
