''' <summary>
''' Checks PropertyListClass by saving typed values to an XML file and loading them back, by
''' replacing and deleting entries, and by loading missing or unrelated files. Every test makes its
''' own list, and any test needing a file also gets a new temporary folder, so no test depends on
''' another.
''' </summary>
Public Class PropertyListTests
    Public Shared Sub ValuesSurviveASaveAndLoad()
        Dim FilePath As String = Path.Combine(NewFolder(), "p.xml")
        Dim List As New PropertyListClass
        List.Add("Title", "Song")
        List.Add("Count", 12)
        List.Add("Flag", True)
        List.Add("Gain", -1.5)
        Assert.IsTrue(List.SaveToFile(FilePath), "saved")

        Dim Loaded As PropertyListClass = PropertyListClass.LoadFromFile(FilePath)
        ' The value was saved as "Title" and is read back as "title", so a name must match
        ' whatever its case.
        Assert.AreEqual("Song", Loaded("title"), "name lookup ignores case")
        Assert.AreEqual(12, Loaded.GetPropertyObj("Count").IntegerValue, "integer")
        Assert.IsTrue(Loaded.GetPropertyObj("FLAG").BooleanValue, "boolean")
        Assert.AreEqual(-1.5, Loaded.GetPropertyObj("Gain").FloatValue, "double")
        ' A name that was never added is expected to read as an empty string, not to throw.
        Assert.AreEqual("", Loaded("Missing"), "missing name")
    End Sub

    Public Shared Sub AddReplacesAndTheIndexerSetsOnlyExistingNames()
        Dim List As New PropertyListClass
        List.Add("A", "1")
        List.Add("B", "2")
        List.Add("a", "3")
        ' Adding "a" must remove the earlier "A" and append the new entry, so the order becomes B
        ' then a rather than a then B.
        Assert.AreEqual("B,a", String.Join(",", List.Properties.Select(Function(p) p.PropertyName)), "order after replacing A")
        List("b") = "4"
        List("C") = "5"
        Assert.AreEqual("4", List("B"), "set through the indexer")
        ' Assigning through the indexer to a name not in the list must be ignored.
        Assert.IsTrue(Not List.PropertyExists("C"), "indexer adds no name")
        ' AndAlso calls the second DeleteProperty only if the first succeeded, and that second
        ' call must return False.
        Assert.IsTrue(List.DeleteProperty("A") AndAlso Not List.DeleteProperty("A"), "deleted once")
    End Sub

    Public Shared Sub LoadingAMissingOrForeignFileGivesNothing()
        Dim Folder As String = NewFolder()
        Assert.IsTrue(PropertyListClass.LoadFromFile(Path.Combine(Folder, "none.xml")) Is Nothing, "missing file")
        ' The file is well-formed XML, but its root is not a property list.
        File.WriteAllText(Path.Combine(Folder, "bad.xml"), "<other/>")
        Assert.IsTrue(PropertyListClass.LoadFromFile(Path.Combine(Folder, "bad.xml")) Is Nothing, "foreign file")
    End Sub
End Class
