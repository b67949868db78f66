'Tests of class prefs: one per job, then the rules that Load and Save rest on.
'No test reaches the "Unknown Preference Type" message box, which waits for a click.
Public Class PrefsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random folder under the temp path, so files written by
    ''' different tests never collide.
    ''' </summary>
    Private ReadOnly Folder As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName())

    Public Sub New()
        ' xUnit builds a new instance for each test, so this runs before every test body and the
        ' folder exists before any file is written into it.
        System.IO.Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes every plist the test left behind.
        System.IO.Directory.Delete(Folder, True)
    End Sub

    'Writes a plist whose dict holds the given entries and returns its path.
    Private Function PlistFile(ByVal dict As String) As String
        ' The random name keeps several PlistFile calls in one test from overwriting each other.
        Dim path As String = System.IO.Path.Combine(Folder, System.IO.Path.GetRandomFileName())
        ' The entries are pasted in as raw text, so they must be well-formed XML fragments.
        System.IO.File.WriteAllText(path, "<?xml version=""1.0""?><plist version=""1.0""><dict>" & dict & "</dict></plist>")
        Return path
    End Function

    'Saves one entry of each of the seven types to a new file and returns the store.
    Private Function SavedAllSevenTypes() As prefs
        Dim Pref As New prefs
        Pref.Add("On", True)
        Pref.Add("Count", -7)
        Pref.Add("Name", "")
        Pref.Add("Where", New Point(10, -5))
        Pref.Add("Recent", New List(Of String) From {"a", "b"})
        Pref.Add("Sizes", New List(Of Integer) From {1, -2})
        Pref.Add("Aliases", New Dictionary(Of String, String) From {{"x", "ex"}, {"y", "why"}})
        ' Setting MyFile directly, with no Load, gives Save its target.
        Pref.MyFile = System.IO.Path.Combine(Folder, System.IO.Path.GetRandomFileName())
        Pref.Save()
        Return Pref
    End Function

    <Fact>
    Public Sub LookupGivesTheStoredValueOrTheDefaultWithoutStoringIt()
        Dim Pref As New prefs
        Pref.Add("Width", 640)
        Pref("Width") = 800
        ' Lookup returns the value set through the indexer, 800, not its default of 1.
        Assert.Equal(800, Pref.Lookup("Width", 1))
        Assert.Equal("none", Pref.Lookup("Height", "none"))
        ' The default "none" returned for Height is not stored as a key.
        Assert.False(Pref.ContainsKey("Height"))
    End Sub

    <Fact>
    Public Sub SaveWritesEachTypeAfterItsKey()
        Dim Pref As prefs = SavedAllSevenTypes()
        Dim xml As New System.Xml.XmlDocument
        xml.Load(Pref.MyFile)
        Assert.Equal("plist", xml.DocumentElement.Name)
        Dim names As New List(Of String)
        ' The plist's first child is the dict, whose children alternate key and value elements, so
        ' the list pairs each key with the element after it.
        For Each node As System.Xml.XmlNode In xml.DocumentElement.FirstChild.ChildNodes
            names.Add(node.Name & "=" & node.InnerText)
        Next
        ' Booleans are written in lowercase. A non-negative number inside point or integer-list
        ' text carries a leading space and a negative one does not, as in " 10,-5" and " 1-2".
        ' String-list items run together, as in "ab".
        Assert.Equal({"key=On", "boolean=true", "key=Count", "integer=-7", "key=Name", "string=",
                      "key=Where", "point= 10,-5", "key=Recent", "liststring=ab", "key=Sizes", "listinteger= 1-2",
                      "key=Aliases", "dictionarystring=xexywhy"}, names)
    End Sub

    <Fact>
    Public Sub LoadReadsSavedValuesOverTheDefaults()
        Dim Saved As prefs = SavedAllSevenTypes()
        Dim Pref As New prefs
        Pref.Add("On", False)
        Pref.Add("Count", 0)
        Pref.Add("Kept", "default")
        Pref.Load(Saved.MyFile)
        ' The count is 8: the seven loaded keys plus Kept. On and Count are overwritten, not
        ' duplicated.
        Assert.Equal(8, Pref.Count)
        Assert.Equal("default", Pref("Kept"))
        For Each entry As KeyValuePair(Of String, Object) In Saved
            Assert.Equal(entry.Value, Pref(entry.Key))
        Next
    End Sub

    <Fact>
    Public Sub LoadOfAMissingFileKeepsTheDefaultsAndSaveCreatesIt()
        Dim path As String = System.IO.Path.Combine(Folder, "new.plist")
        Dim Pref As New prefs
        Pref.Add("Count", 3)
        ' A missing file keeps the defaults but still sets the path that the following Save writes
        ' to.
        Pref.Load(path)
        Assert.Equal(3, Pref("Count"))
        Pref.Save()
        Dim Reloaded As New prefs
        Reloaded.Load(path)
        Assert.Equal(3, Reloaded("Count"))
    End Sub

    <Fact>
    Public Sub MyFilePointsSaveAtAFileWithoutLoad()
        Dim Pref As New prefs
        Pref.Add("Name", "alice")
        Pref.MyFile = System.IO.Path.Combine(Folder, "mine.plist")
        Pref.Save()
        Dim Reloaded As New prefs
        Reloaded.Load(Pref.MyFile)
        Assert.Equal("alice", Reloaded("Name"))
    End Sub

    <Fact>
    Public Sub LoadReadsEachValueByTheRuleOfItsType()
        Dim Pref As New prefs
        Pref.Load(PlistFile("<key>Spaced</key><integer>  42</integer><key>Text</key><integer>abc</integer>" &
                            "<key>Capital</key><boolean>True</boolean><key>Lower</key><boolean>true</boolean>" &
                            "<key>NoComma</key><point>5</point><key>Extra</key><point>1,2,3</point>" &
                            "<key>Empty</key><string/>"))
        Assert.Equal(42, Pref("Spaced"))
        ' Text in an integer element reads as 0 rather than raising an error.
        Assert.Equal(0, Pref("Text"))
        ' Only lowercase "true" reads as True.
        Assert.Equal(False, Pref("Capital"))
        Assert.Equal(True, Pref("Lower"))
        ' A point with no comma reads as (0,0), and one with three parts keeps the first two.
        Assert.Equal(New Point(0, 0), Pref("NoComma"))
        Assert.Equal(New Point(1, 2), Pref("Extra"))
        Assert.Equal("", Pref("Empty"))
    End Sub

    <Fact>
    Public Sub LoadStopsAtABrokenEntryWithAnErrorAndKeepsWhatItRead()
        Dim Pref As New prefs
        Pref.Add("Late", "default")
        ' 99999999999 is beyond Integer's maximum of 2147483647, so Load throws partway through
        ' the file.
        Assert.Throws(Of OverflowException)(Sub() Pref.Load(PlistFile("<key>First</key><string>one</string><key>Big</key><integer>99999999999</integer>" &
                                                                      "<key>Late</key><string>two</string>")))
        Assert.Equal("one", Pref("First"))
        ' Entries after the failing one are never read, so Late keeps its default, while First,
        ' read before it, stays.
        Assert.Equal("default", Pref("Late"))
        Assert.False(Pref.ContainsKey("Big"))
        ' A trailing key with no value element throws, after Second has been stored.
        Assert.Throws(Of NullReferenceException)(Sub() Pref.Load(PlistFile("<key>Second</key><string>two</string><key>Odd</key>")))
        Assert.Equal("two", Pref("Second"))
        Dim NoRoot As String = PlistFile("")
        System.IO.File.WriteAllText(NoRoot, "<?xml version=""1.0""?>")
        ' A file holding only the XML declaration has no root element, so parsing fails.
        Assert.Throws(Of System.Xml.XmlException)(Sub() Pref.Load(NoRoot))
        System.IO.File.WriteAllText(NoRoot, "<plist/>")
        ' An empty plist has no dict child.
        Assert.Throws(Of NullReferenceException)(Sub() Pref.Load(NoRoot))
        ' The failed loads leave three entries: Late, First and Second.
        Assert.Equal(3, Pref.Count)
    End Sub

    <Fact>
    Public Sub SaveNeedsAFileAndAValue()
        Dim Pref As New prefs
        Pref.Add("Name", Nothing)
        ' With no file set, Save returns without error even though a value is Nothing.
        Pref.Save()
        Pref.Load("")
        Assert.Null(Pref.MyFile)
        Pref.MyFile = System.IO.Path.Combine(Folder, "null.plist")
        ' Once a file is set, the Nothing value throws, and the next assertion shows that no file
        ' is left behind.
        Assert.Throws(Of NullReferenceException)(Sub() Pref.Save())
        Assert.False(System.IO.File.Exists(Pref.MyFile))
    End Sub
End Class
