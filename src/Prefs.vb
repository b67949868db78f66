''' 
''' This class is used for managing user preferences in a conveniently centralized location.  It minimizes efforts to add new preference options and
''' removes any code clutter associated with saving and loading the option.  Simply include the following lines in relevant code.
''' 
''' The easiest way to make use of the class is to include the following code into your Main Form:
'''[ Public Shared Pref As New Prefs ]
'''
''' At any time you can access the class using the following code:
'''[ PrefsClass.Pref.[variable].Value = [value] ]
''' 
''' If you want to use the same variable across multiple forms you will need to pass a pointer to PrefsClass.
''' Simply declare a local PrefsClass variable in each form you want to share a common reference.  In each form you should
''' then include the following code:
'''[ Main.Pref.Add([key], [defaultvalue]) ]
'''
''' [key] should be some unique, hopefully meaningful word or string.  This should be used to reference the value later.
''' [defaultvalue] is whatever value that variable is supposed to default to.
''' 
''' Here's a concrete example.  Suppose you are creating a text editor and wish the user to be able to adjust the label color 
''' of line numbers.  You can then add the following code into the form.
''' For the declaration:
'''[ Dim Pref As Main.Pref ]
'''For the Form_Load function:
'''[ Pref = Main.Pref ]
'''Alternatively, instead of a local reference you could just use: Main.Pref ... some people may think that is tedious to type
'''and it is too easy to overload the Form code.  I upload the shortest way I know how.
'''Finally, we need to add the actual variable (likely to be either the Form_Load or Declare code):
'''[ Pref.Add("LineLabelColor", Color.Black) ] 'assuming black is the default
''' 
''' Now, you can use and reference the variable.  For example, we could do the following:
'''[ Label1.ForeColor = Pref("LineLabelColor")
'''[ Pref("LineLabelColor") = Color.Blue 'or any other color code.
''' 
''' The big question then is how do we save, load, and actually use this dictionary.  It's all internally handled.  You just identify
''' a file to be used for storage.  All this is done through the Load and Save commands.
'''
''' Load Usage Example:
''' Main.Pref.Load(UserConfigLocation & "Preferences.plist")
'''
''' Save Usage Example:
''' Main.Pref.Save()
'''
''' Intelisense Note:  Since technically this is imports a dictionary, intelisense may or may not list all the dictionary features.
''' 
Public Class prefs
    Inherits Dictionary(Of String, Object)  'This line is the shortest way to indicate a dictionary.  The string is a pointer
    'to the variable name while the object is a pointer to whatever value you wish to assign it.  Note that the Value is sometimes
    'referred to as a ValuePair and strings are most useful, though ALL variable types are allowed.

    Private File As String 'The actual file used as a data store.

    Public Property MyFile() As String 'might be useful for other purposes
        Get
            Return File
        End Get
        Set(ByVal value As String)
            File = value
        End Set
    End Property

    Public Sub Load(ByVal Path As String)
        'This is a slightly modified crashboard loading procedure.  In theory this code could appear in the PLISTClass but for
        'consistency I left it here.  This requires that you load your user data to a different plist than the CustomCrashboard data.
        If Path <> "" Then
            ' The path is stored before the existence check, so a later Save creates the file
            ' even when none exists yet. An empty path leaves the previous file unchanged.
            File = Path
            Dim info As System.IO.FileInfo = New System.IO.FileInfo(File)
            If info.Exists Then
                Dim xml As New System.Xml.XmlDocument
                xml.XmlResolver = Nothing 'do not resolve external entities
                xml.Load(File) 'Loads the XML to memory
                ' A file with no root or an empty root makes root or root.FirstChild Nothing.
                ' The resulting exception reaches the caller and no preferences are loaded.
                Dim root As System.Xml.XmlNode = xml.DocumentElement 'finds the first child.  This can be any name because it was defined by the program.
                root = root.FirstChild 'technically this is the document frame, but keep loading until we get down to the end product configuration data.
                Dim children As System.Xml.XmlNodeList = root.ChildNodes 'this is the actual data.
                Dim a As Integer
                ' Entries are read as pairs: a key element followed by its typed value
                ' element. Every child node counts, so the dict must hold only those elements.
                ' An odd count makes children(a + 1) Nothing, and the exception that follows
                ' ends loading and reaches the caller; the entries read so far are kept.
                For a = 0 To children.Count - 1 Step 2
                    Dim child As System.Xml.XmlNode = children(a)
                    Dim childtype As System.Xml.XmlNode = children(a + 1)
                    Select Case childtype.Name
                        Case "boolean"
                            ' The indexer overwrites any default added earlier with Add, so
                            ' duplicate keys never throw. Keys missing from the file keep
                            ' their defaults, because nothing is cleared first.
                            Me(child.FirstChild.Value) = LoadBoolean(childtype)
                        Case "integer"
                            Me(child.FirstChild.Value) = LoadInteger(childtype)
                        Case "string"
                            Me(child.FirstChild.Value) = LoadString(childtype)
                        Case "point"
                            Me(child.FirstChild.Value) = LoadPoint(childtype)
                        Case "liststring"
                            Me(child.FirstChild.Value) = LoadListString(childtype)
                        Case "listinteger"
                            Me(child.FirstChild.Value) = LoadListInteger(childtype)
                        Case "dictionarystring"
                            Me(child.FirstChild.Value) = LoadDictionaryString(childtype)
                        Case Else
                            ' The message box does not stop the loop, so the remaining entries
                            ' still load.
                            MsgBox("Unknown Preference Type: " & childtype.Name)
                    End Select
                Next
            End If
        End If

    End Sub

    'Starting with the desired node runs through several quick evaluations to generate string
    Private Function LoadString(ByVal child As System.Xml.XmlNode) As String
        If child.FirstChild IsNot Nothing Then
            Return child.FirstChild.Value
        End If
        ' An element with no text node, such as an empty string written by SaveString, has no
        ' FirstChild, so it reads back as "".
        Return "" 'default string
    End Function

    'Starting with the desired node runs through several quick evaluations to generate integer
    Private Function LoadInteger(ByVal child As System.Xml.XmlNode) As Integer
        ' Val skips leading spaces and stops at the first non-numeric character. Str writes " 42"
        ' on save, which reads back as 42, and text such as "abc" gives 0. The Double result is
        ' converted implicitly, so a value beyond the Integer range throws.
        Return Val(LoadString(child))
    End Function
    'Starting with the desired node runs through several quick evaluations to generate a point
    Private Function LoadPoint(ByVal child As System.Xml.XmlNode) As System.Drawing.Point
        Dim parts() As String = Split(LoadString(child), ",")
        ' At least one comma is required. Empty or comma-free text gives (0,0), and any elements
        ' after the second are ignored.
        If UBound(parts) > 0 Then
            ' CInt tolerates the leading spaces Str adds, so " 10, 20" gives (10,20). Non-numeric
            ' parts throw, which ends Load.
            Return New Point(CInt(parts(0)), CInt(parts(1)))
        Else
            Return New Point(0, 0)
        End If
    End Function

    'Starting with the desired node runs through several quick evaluations to generate boolean
    Private Function LoadBoolean(ByVal child As System.Xml.XmlNode) As Boolean
        ' Only the exact lower-case "true" written by SaveBoolean gives True. Anything else,
        ' including "True" or empty text, gives False.
        If LoadString(child) = "true" Then
            Return True
        Else
            Return False
        End If
    End Function

    'Starting with the desired node runs through several quick evaluations to generate a list of string
    Private Function LoadListString(ByVal child As System.Xml.XmlNode) As List(Of String)
        Dim val As New List(Of String)
        Dim children As System.Xml.XmlNodeList = child.ChildNodes 'each child is a key value type boolean, integer, or string; then key name
        For a As Integer = 0 To children.Count - 1 Step 1 'children are grouped into pairs
            val.Add(LoadString(children(a)))
        Next
        Return val
    End Function
    'Starting with the desired node runs through several quick evaluations to generate a list of integer
    Private Function LoadListInteger(ByVal child As System.Xml.XmlNode) As List(Of Integer)
        Dim val As New List(Of Integer)
        Dim children As System.Xml.XmlNodeList = child.ChildNodes 'each child is a key value type integer, or integer; then key name
        For a As Integer = 0 To children.Count - 1 Step 1 'children are grouped into pairs
            val.Add(LoadInteger(children(a)))
        Next
        Return val
    End Function

    'Starting with the desired node runs through several quick evaluations to generate a dictionary of strings
    Private Function LoadDictionaryString(ByVal child As System.Xml.XmlNode) As Dictionary(Of String, String)
        Dim val As New Dictionary(Of String, String)
        Dim children As System.Xml.XmlNodeList = child.ChildNodes 'each child is a key value type string, or integer; then key name
        ' This pairing works like the top level: each key element is followed by a string element.
        For a As Integer = 0 To children.Count - 1 Step 2 'children are grouped into pairs using a modified step
            Dim keynode As System.Xml.XmlNode = children(a) 'this is the key
            Dim valuenode As System.Xml.XmlNode = children(a + 1) 'this is the value
            ' A key element with no text has no FirstChild, so this throws and the whole Load
            ' stops.
            val(keynode.FirstChild.Value) = LoadString(valuenode)
        Next
        Return val
    End Function

    'This has been modified to save multiple formats into the XML file including String, Integer, List Of String, or List
    Public Sub Save()
        ' Nothing is written until Load or MyFile has supplied a path.
        If File <> "" Then
            Dim xml As New System.Xml.XmlDocument
            xml.AppendChild(xml.CreateXmlDeclaration("1.0", "UTF-8", ""))
            Dim TopElement As System.Xml.XmlElement = xml.CreateElement("plist")
            TopElement.SetAttribute("version", "1.0")
            xml.AppendChild(TopElement)
            Dim topdic As System.Xml.XmlNode = TopElement.AppendChild(xml.CreateElement("dict"))
            For Each basepair As KeyValuePair(Of String, Object) In Me
                Dim basename As String = basepair.Key
                Dim baseval As Object = basepair.Value
                ' The key is written before the value type is checked, and taken out again for a type
                ' with no value element. Every key needs exactly one value element after it to keep
                ' Load's pairing aligned.
                Dim keynode As System.Xml.XmlNode = topdic.AppendChild(xml.CreateElement("key"))
                keynode.AppendChild(xml.CreateTextNode(basename))
                ' The match uses the runtime type name. List(Of Integer) shows up as
                ' List`1[System.Int32], and any type not listed falls to the message box. A
                ' Nothing value throws here, and Save has no Try.
                Select Case baseval.GetType.ToString
                    Case "System.Boolean"
                        SaveBoolean(topdic, xml, baseval)
                    Case "System.Int32"
                        SaveInteger(topdic, xml, baseval)
                    Case "System.Integer"
                        SaveInteger(topdic, xml, baseval)
                    Case "System.String"
                        SaveString(topdic, xml, baseval)
                    Case "System.Drawing.Point"
                        SavePoint(topdic, xml, baseval)
                    Case "System.Collections.Generic.List`1[System.String]"
                        SaveListString(topdic, xml, baseval)
                    Case "System.Collections.Generic.List`1[System.Int32]"
                        SaveListInteger(topdic, xml, baseval)
                    Case "System.Collections.Generic.Dictionary`2[System.String,System.String]"
                        SaveDictionaryString(topdic, xml, baseval)
                    Case Else
                        MsgBox("Unknown Preference Type: " & baseval.GetType.ToString)
                        topdic.RemoveChild(keynode)
                End Select
            Next
            ' This overwrites the whole file with the current contents. I/O errors reach the
            ' caller.
            xml.Save(File)
        End If
    End Sub

    'Save dictionary of string
    Private Sub SaveDictionaryString(ByVal parent As System.Xml.XmlNode, ByVal xml As System.Xml.XmlDocument, ByVal Value As Dictionary(Of String, String))
        Dim valuenode As System.Xml.XmlNode = parent.AppendChild(xml.CreateElement("dictionarystring")) 'named after the value's type
        For Each basepair As KeyValuePair(Of String, String) In Value
            Dim basename As String = basepair.Key
            Dim baseval As String = basepair.Value
            Dim keynode As System.Xml.XmlNode = valuenode.AppendChild(xml.CreateElement("key"))
            keynode.AppendChild(xml.CreateTextNode(basename))

            SaveString(valuenode, xml, baseval)
        Next

    End Sub

    'Save list Of string
    Private Sub SaveListString(ByVal parent As System.Xml.XmlNode, ByVal xml As System.Xml.XmlDocument, ByVal value As List(Of String))
        Dim valuenode As System.Xml.XmlNode = parent.AppendChild(xml.CreateElement("liststring")) 'named after the value's type
        For a As Integer = 0 To value.Count - 1
            SaveString(valuenode, xml, value(a))
        Next

    End Sub

    'Save list Of integer
    Private Sub SaveListInteger(ByVal parent As System.Xml.XmlNode, ByVal xml As System.Xml.XmlDocument, ByVal value As List(Of Integer))
        Dim valuenode As System.Xml.XmlNode = parent.AppendChild(xml.CreateElement("listinteger")) 'named after the value's type
        For a As Integer = 0 To value.Count - 1
            SaveInteger(valuenode, xml, value(a))
        Next

    End Sub

    'Generate a boolean saving
    Private Sub SaveBoolean(ByVal parent As System.Xml.XmlNode, ByVal xml As System.Xml.XmlDocument, ByVal Value As Boolean)
        Dim valuenode As System.Xml.XmlNode = parent.AppendChild(xml.CreateElement("boolean")) 'named after the value's type
        If Value = True Then
            valuenode.AppendChild(xml.CreateTextNode("true"))
        Else
            valuenode.AppendChild(xml.CreateTextNode("false"))
        End If
    End Sub

    'generate an integer saving
    Private Sub SaveInteger(ByVal parent As System.Xml.XmlNode, ByVal xml As System.Xml.XmlDocument, ByVal Value As Integer)
        Dim valuenode As System.Xml.XmlNode = parent.AppendChild(xml.CreateElement("integer")) 'named after the value's type
        ' Str puts a leading space before non-negative numbers: 7 becomes " 7", while -7 becomes
        ' "-7". LoadInteger reads both back.
        valuenode.AppendChild(xml.CreateTextNode(Str(Value)))
    End Sub

    'Generate a string saving
    Private Sub SaveString(ByVal parent As System.Xml.XmlNode, ByVal xml As System.Xml.XmlDocument, ByVal Value As String)
        Dim valuenode As System.Xml.XmlNode = parent.AppendChild(xml.CreateElement("string")) 'named after the value's type
        valuenode.AppendChild(xml.CreateTextNode(Value))
    End Sub

    'Generate a system.drawing.point saving
    Private Sub SavePoint(ByVal parent As System.Xml.XmlNode, ByVal xml As System.Xml.XmlDocument, ByVal Value As Point)
        Dim valuenode As System.Xml.XmlNode = parent.AppendChild(xml.CreateElement("point")) 'named after the value's type
        ' With values 10 and -5 this writes " 10,-5", which LoadPoint splits on the comma.
        valuenode.AppendChild(xml.CreateTextNode(Str(Value.X) & "," & Str(Value.Y)))
    End Sub

    'used with the older Classic crashboard.  Do not really want in the new crashboard.
    Public Function Lookup(ByVal thekey As String, ByVal DefaultValue As Object) As Object
        ' The default is only returned and never stored, so a later Save does not write it.
        If Me.ContainsKey(thekey) Then
            Return Me(thekey)
        Else
            Return DefaultValue
        End If
    End Function
End Class
