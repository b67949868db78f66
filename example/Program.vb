''' Example: keeps a few preferences in the plist file named by the first argument.
''' Usage: Example.exe FILE [KEY VALUE]...
Module Program
    Sub Main(ByVal args() As String)
        Dim Pref As New prefs
        Pref.Add("Name", "nobody")
        Pref.Add("Count", 3)
        Pref.Add("Enabled", True)
        Pref.Add("Position", New Point(10, -5))
        Pref.Load(args(0))
        For a As Integer = 1 To args.Length - 2 Step 2
            Pref(args(a)) = args(a + 1)
        Next
        Pref.Save()
        Console.WriteLine(System.IO.File.ReadAllText(Pref.MyFile))
        Console.WriteLine("Lookup(""Width"", 640): " & Pref.Lookup("Width", 640).ToString)
    End Sub
End Module
