Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports Microsoft.Win32

Public Class AppSettingsTests

    Private Shared Function NewSettings() As AppSettings
        ' A GUID in the app name gives each test its own settings key, so values from other tests
        ' or earlier runs are never read.
        Return New AppSettings("Tests " & Guid.NewGuid.ToString, "Galdero Technologies Tests", RegistryHive.LocalMachine)
    End Function

    <Fact>
    Public Sub SavedSettingsAreReadByANewInstance()
        Dim Saved = NewSettings()
        ' Three value types are saved: a string with an apostrophe, an integer, and a list.
        Saved.localAppSettings("Name") = "it's"
        Saved.localAppSettings("Count") = 5
        Saved.localAppSettings("List") = New List(Of String) From {"a", "b"}
        Saved.Save()

        ' A separate instance reading the same app name sees only what Save stored.
        Dim Read As New AppSettings(Saved.AppName, "Galdero Technologies Tests", RegistryHive.LocalMachine)
        Read.Read()
        Assert.Equal("it's", Read("Name"))
        Assert.Equal(5, Read("Count"))
        Assert.Equal({"a", "b"}, DirectCast(Read("List"), List(Of String)))
        ' The second argument is returned when the name is missing.
        Assert.Equal("none", Read("Missing", "none"))
    End Sub

    <Fact>
    Public Sub ReadSpecificTakesTheListedSettingsOrAllButThem()
        Dim Saved = NewSettings()
        Saved.localAppSettings("A") = "1"
        Saved.localAppSettings("B") = "2"
        Saved.Save()

        ' Built without the hive argument, yet it still reads what Saved wrote.
        Dim Listed As New AppSettings(Saved.AppName, "Galdero Technologies Tests")
        Listed.ReadSpecific(New List(Of String) From {"A"})
        Assert.True(Listed.HasSetting("A"))
        Assert.False(Listed.HasSetting("B"))

        Dim Excluded As New AppSettings(Saved.AppName, "Galdero Technologies Tests")
        ' True inverts the list, so every setting except A is read.
        Excluded.ReadSpecific(New List(Of String) From {"A"}, True)
        Assert.False(Excluded.HasSetting("A"))
        Assert.Equal("2", Excluded("B"))
    End Sub

    Private Shared Function SettingsForm() As Form
        Dim f As New Form
        ' Only controls tagged "save" take part. Untagged keeps "left" as its default text.
        f.Controls.Add(New ComboBox With {.Name = "Combo", .Tag = "save", .DropDownStyle = ComboBoxStyle.DropDown})
        f.Controls.Add(New CheckBox With {.Name = "Check", .Tag = "save"})
        f.Controls.Add(New NumericUpDown With {.Name = "Number", .Tag = "save"})
        f.Controls.Add(New TextBox With {.Name = "Text", .Tag = "save"})
        f.Controls.Add(New TextBox With {.Name = "Untagged", .Text = "left"})
        Return f
    End Function

    <Fact>
    Public Sub FormControlsTaggedSaveAreSavedAndLoaded()
        Dim Saved = NewSettings()
        Using f = SettingsForm()
            Dim Combo = DirectCast(f.Controls("Combo"), ComboBox)
            Combo.Items.Add("first")
            Combo.Text = "typed"
            DirectCast(f.Controls("Check"), CheckBox).Checked = True
            DirectCast(f.Controls("Number"), NumericUpDown).Value = 7
            f.Controls("Text").Text = "hello"
            f.Controls("Untagged").Text = "changed"
            ' Values set on the tagged controls are stored; Untagged's change is not.
            Saved.SaveLoadFormSettings(f.Controls, "save", True)
        End Using
        Assert.False(Saved.HasSetting("Untagged"))

        Dim Loaded As New AppSettings(Saved.AppName, "Galdero Technologies Tests")
        Loaded.Read()
        Using f = SettingsForm()
            ' A fresh form receives the stored values.
            Loaded.SaveLoadFormSettings(f.Controls, "load", True)
            Dim Combo = DirectCast(f.Controls("Combo"), ComboBox)
            Assert.Equal("typed", Combo.Text)
            ' The typed text is added to the combo's items after the existing "first".
            Assert.Equal({"first", "typed"}, Combo.Items.Cast(Of String))
            Assert.True(DirectCast(f.Controls("Check"), CheckBox).Checked)
            Assert.Equal(7D, DirectCast(f.Controls("Number"), NumericUpDown).Value)
            Assert.Equal("hello", f.Controls("Text").Text)
            Assert.Equal("left", f.Controls("Untagged").Text)
        End Using
    End Sub

End Class

Public Class AppLicenseTests

    <Fact>
    Public Sub ALicenseNotSignedByTheMakersKeyIsRefused()
        Dim Signer As New AppLicense("TextFileImport")
        Signer.License("Product") = "All Products"
        ' Signed with a freshly generated 1024-bit key pair that CheckLicense does not accept.
        Dim Signed As String = Signer.SignLicense(New RSACryptoServiceProvider(1024).ToXmlString(True))

        Dim Checker As New AppLicense("TextFileImport")
        Dim Why As String = Nothing
        AddHandler Checker.LicenseExpired, Sub(w) Why = w
        ' A refusal raises LicenseExpired with "Invalid license." and leaves the timer off.
        Assert.False(Checker.CheckLicense(Signed))
        Assert.Equal("Invalid license.", Why)
        Assert.False(Checker.LicenseTimer.Enabled)
    End Sub

    <Fact>
    Public Sub TheTimerExpiresByDateAndBySessionMinutes()
        Dim License As New AppLicense("TextFileImport")
        Dim Reasons As New Concurrent.ConcurrentQueue(Of String)
        AddHandler License.LicenseExpired, Sub(w) Reasons.Enqueue(w)
        ' Zero session minutes and an expiry date of yesterday each make a timer tick raise
        ' LicenseExpired; the session reason comes first.
        License.License("Session Minutes Allowed") = 0
        License.License("Expire Date") = Now.AddDays(-1)
        License.LicenseTimer.Enabled = True

        Dim Until = Now.AddSeconds(10)
        ' Waits up to 10 seconds for both reasons, then stops the timer so it raises no more.
        Do While Reasons.Count < 2 AndAlso Now < Until
            Threading.Thread.Sleep(100)
        Loop
        License.LicenseTimer.Enabled = False
        Assert.Equal({"This demo has run for 0 minutes and will now expire.",
                      "The license has expired.  Visit www.quaberen.com to learn more about buying the retail version of TextFileImport"}, Reasons)
    End Sub

End Class

Public Class ImportSqlTests

    Private Shared ReadOnly NL As String = Environment.NewLine

    <Fact>
    Public Sub AnImportWithoutAFaceIsQueuedReady()
        Dim Importer As New DataImporterClass
        Dim Import = Importer.CreateImport
        Import.RecordRequest = DataImporterClass.RecordRequests.MakeInactive
        Import.Fields("LastName") = "O'Brien"
        Import.Fields("Odd]Name") = "x"

        ' Fixed columns come first, one per line: the GUID as BatchReference, ImportNow 1,
        ' RecordRequest 2 for MakeInactive, RecordStatus 0. Field names follow in brackets with
        ' "]" doubled, values go in quotes with "'" doubled, and scope_identity returns the new
        ' row's key.
        Dim Sql = Importer.ConvertImportToSQL(Import)
        Assert.Equal("insert into DataImportTable (" & NL & "BatchReference" & NL & ",ImportNow" & NL & ",RecordRequest" & NL &
                     ",RecordStatus" & NL & ",[LastName]" & NL & ",[Odd]]Name]" & NL & ") values (" & NL &
                     "'" & Import.GUID.ToString & "'" & NL & ",1" & NL & ",2" & NL & ",0" & NL &
                     ",'O''Brien'" & NL & ",'x'" & NL & ") select scope_identity()" & NL, Sql)
    End Sub

    <Fact>
    Public Sub AVisitorWithAFaceOrASignatureLeavesRecordStatusToTheWorker()
        Dim Importer As New DataImporterClass
        Dim Import = Importer.CreateImport
        Import.Visitor = True
        Import.Face = {1, 2}

        Dim Sql = Importer.ConvertImportToSQL(Import)
        ' A visitor goes to VisitorDataImportTable. With a face or a signature, RecordStatus is
        ' left out, and the row's last two values are 1 and 0: a face but no signature.
        Assert.StartsWith("insert into VisitorDataImportTable (", Sql)
        Assert.DoesNotContain("RecordStatus", Sql)
        Assert.Contains(",1" & NL & ",0" & NL & ") select", Sql)
        Import.Face = Nothing
        Import.Signature = {3}
        Assert.DoesNotContain("RecordStatus", Importer.ConvertImportToSQL(Import))
    End Sub

    <Fact>
    Public Sub ListsJoinWithAnEllipsisLineBetween()
        Dim Importer As New DataImporterClass
        ' Two items get a "..." line between them; a single item gets just its newline.
        Assert.Equal("a" & NL & "..." & NL & "b" & NL, Importer.ConvertListOfStringToString(New List(Of String) From {"a", "b"}))
        Assert.Equal("a" & NL, Importer.ConvertListOfStringToString(New List(Of String) From {"a"}))
    End Sub

End Class

Public Class ListViewHelperTests

    <Fact>
    Public Sub ASubItemSearchSkipsRowsWithoutThatColumn()
        Dim Lv As New ListView
        Lv.Items.Add("short")
        Lv.Items.Add("long").SubItems.Add("match")
        ' Searching column 1 from item 0 with a Like pattern, "short" has no sub-item 1 and is
        ' skipped, while "long" matches at index 1. No match gives -1.
        Assert.Equal(1, ListViewHelper.FindListViewSubItemLike(Lv, 0, 1, "mat*"))
        Assert.Equal(-1, ListViewHelper.FindListViewSubItemLike(Lv, 0, 1, "none"))
    End Sub

End Class

Public Class FileAndXmlTests

    <Fact>
    Public Sub RecursiveFileListFindsMatchingFilesInEveryFolder()
        Dim Root = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString)
        Directory.CreateDirectory(Path.Combine(Root, "sub", "deeper"))
        File.WriteAllText(Path.Combine(Root, "a.txt"), "")
        File.WriteAllText(Path.Combine(Root, "b.csv"), "")
        File.WriteAllText(Path.Combine(Root, "sub", "deeper", "c.txt"), "")

        ' The pattern applies in every subfolder: a.txt at the root and c.txt two levels down
        ' match, and b.csv does not.
        Dim Found = New RecursiveFileList(Root, "*.txt").ReturnFiles.Cast(Of String).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f)
        Assert.Equal({"a.txt", "c.txt"}, Found)
        ' Without a pattern all three files are listed; without a root the list is empty.
        Assert.Equal(3, New RecursiveFileList(Root).ReturnFiles.Count)
        Assert.Empty(New RecursiveFileList().ReturnFiles)
    End Sub

    <Fact>
    Public Sub SerializableDictionaryRoundTripsThroughXml()
        Dim Dic As New SerializableDictionary(Of String, Integer) From {{"one", 1}, {"two", 2}}
        Dim Serializer As New XmlSerializer(GetType(SerializableDictionary(Of String, Integer)))
        Dim Writer As New StringWriter
        Serializer.Serialize(Writer, Dic)

        Dim Back = DirectCast(Serializer.Deserialize(New StringReader(Writer.ToString)), SerializableDictionary(Of String, Integer))
        Assert.Equal(Dic, Back)
        ' An empty Dictionary element deserializes to an empty dictionary.
        Dim Empty = DirectCast(Serializer.Deserialize(New StringReader("<Dictionary />")), SerializableDictionary(Of String, Integer))
        Assert.Empty(Empty)
    End Sub

End Class
