''' <summary>
''' Checks XmlRecordDatabase through its public calls, each test in a fresh temporary folder from
''' TestStore and mostly on the People schema. The calls tested return 0 on success and 1 on
''' failure, and each test reads the failure text back from LastError. The tests cover Init and
''' Uninit with the lock file and images folder, and the schema checks. They also cover the field
''' rules applied on insert, update and load, key assignment and MaxRecords trimming, search, list
''' view filling, saving and reloading, and the field helpers.
''' </summary>
Public Class StoreTests
    <Fact>
    Public Sub Init_ReadsSchemaAndRows_TakesLock_EmptiesImagesFolder()
        Dim sFolder = NewFolder()
        ' A first store writes Ann and Bob to data.xml and releases the folder, so the store below
        ' loads existing rows.
        Dim oFirst = Insert(OpenStore(sFolder:=sFolder), "Ann", "Bob")
        Assert.Equal(0, oFirst.SaveXMLDB())
        Assert.Equal(0, oFirst.Uninit())
        ' A leftover file in xmldbimages, which the next Init must clear.
        File.WriteAllText(Path.Combine(sFolder, "xmldbimages", "stale.jpg"), "x")

        Dim oDB = NewStore(sFolder, People)
        Assert.Equal(0, oDB.Init())

        Assert.True(oDB.IsInited())
        Assert.Equal(7L, oDB.NumFields())
        Assert.Equal("Ann,Bob", Names(oDB))
        Dim oFields = oDB.Fields()
        ' sType keeps the schema's type text, while eType holds the matching enum value.
        Assert.Equal({"alphanumeric", "numeric", "datetime", "text", "image"}, {oFields(1).sType, oFields(0).sType, oFields(2).sType, oFields(4).sType, oFields(5).sType})
        Assert.Equal(XmlRecordDatabase.FieldTypeEnum.FieldTypeEnum_image, oFields(5).eType)
        Assert.Equal({2L, 10L}, {oFields(1).lMinLength, oFields(1).lMaxLength})
        Assert.Equal("Full name", oFields(1).sPrompt)
        Assert.Equal({"A", "B"}, oFields(3).sCodes)
        Assert.True(oFields(0).bKey And oFields(1).bRequired And oFields(1).bListView And oFields(4).bDisplayView)
        ' While inited, the store holds data.xml.lock beside the data file.
        Assert.True(File.Exists(Path.Combine(sFolder, "data.xml.lock")))
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(sFolder, "xmldbimages")))
    End Sub

    <Fact>
    Public Sub Init_WithoutDataFile_IsAnEmptyStore()
        Dim oDB = OpenStore()
        ' With no data.xml yet, Init succeeds with no rows, and saving an empty store works.
        Assert.Equal(0L, oDB.NumRows())
        Assert.Equal(0, oDB.SaveXMLDB())
    End Sub

    <Fact>
    Public Sub Init_ErrorPaths()
        Dim oDB As New XmlRecordDatabase With {.SchemaFileName = "schema.xml"}
        Assert.Equal(1, oDB.Init())
        Assert.Equal("No DB filename specified for DB.", oDB.LastError())

        oDB = New XmlRecordDatabase With {.DBFileName = "data.xml"}
        Assert.Equal(1, oDB.Init())
        Assert.Equal("No DB Schema filename specified for DB.", oDB.LastError())

        oDB = New XmlRecordDatabase With {.Path = NewFolder(), .SchemaFileName = "schema.xml", .DBFileName = "data.xml"}
        Assert.Equal(1, oDB.Init())
        Assert.StartsWith("Schema File does not exist (", oDB.LastError())

        ' A second Init on an inited store fails without undoing the first.
        oDB = OpenStore()
        Assert.Equal(1, oDB.Init())
        Assert.Equal("DB Init cannot be called a secone time.", oDB.LastError())
        Assert.True(oDB.IsInited())

        Dim sFolder = NewFolder()
        ' Rows are checked on load by the same rules as inserts: a one-letter Name breaks
        ' minlength 2. The row gives only Name, and the retry below shows that absent fields are
        ' accepted.
        File.WriteAllText(Path.Combine(sFolder, "data.xml"), "<rows><row><dataelement field=""Name"">A</dataelement></row></rows>")
        oDB = NewStore(sFolder, People)
        Assert.Equal(1, oDB.Init())
        Assert.Equal("Invalid value (too short: 2) for field (Name = A).", oDB.LastError())
        File.WriteAllText(Path.Combine(sFolder, "data.xml"), "<rows><row><dataelement field=""Name"">Ann</dataelement></row></rows>")
        ' The same object retries after its failed Init; finishing within five seconds shows it is
        ' not held up the way a second instance is in the sharing test.
        Dim oWatch = Stopwatch.StartNew()
        Assert.Equal(0, oDB.Init())
        Assert.InRange(oWatch.Elapsed.TotalSeconds, 0, 5)
        Assert.Equal("Ann", Names(oDB))
    End Sub

    <Theory>
    <InlineData("<field name=""Id"" type=""numeric"" listview=""true""/>", "The first field must be defined as the key field.")>
    <InlineData("<field name=""Id"" type=""numeric"" key=""true"" listview=""true""/><field name=""B"" type=""numeric"" key=""true""/>", "The first field is the only field that can be defined as the key field.")>
    <InlineData("<field name=""Id"" type=""alphanumeric"" key=""true"" listview=""true""/>", "The first field (the key field) must be defined as a numeric field.")>
    <InlineData("<field name=""Id"" type=""numeric"" key=""true""/>", "The first field (the key field) must be defined as viewable in the list.")>
    <InlineData("<field name=""Id"" type=""numeric"" key=""true"" listview=""true""/><field name=""B"" type=""money""/>", "Unhandled field type (money).")>
    <InlineData("<field type=""numeric""/>", "Missing attribute in schema XML (name).")>
    <InlineData("", "No fields defined in schema.")>
    Public Sub Init_RefusesABadSchema(sFields As String, sError As String)
        ' Each schema fragment breaks one rule and yields one message, and the store stays
        ' uninited.
        Dim oDB = NewStore(NewFolder(), "<fields>" & sFields & "</fields>")
        Assert.Equal(1, oDB.Init())
        Assert.Equal(sError, oDB.LastError())
        Assert.False(oDB.IsInited())
    End Sub

    <Fact>
    Public Sub Init_DropsOldestRowsBeyondMaxRecords()
        Dim sFolder = NewFolder()
        Dim oBig = OpenStore(sFolder:=sFolder)
        ' A high limit lets all thirteen rows be saved.
        oBig.MaxRecords = 20
        For i = 1 To 13
            Assert.Equal(0, oBig.InsertRow(Person("P" & i)))
        Next
        Assert.Equal(0, oBig.SaveXMLDB())
        Assert.Equal(0, oBig.Uninit())

        ' A fresh store with MaxRecords left as it is: calls fail before Init. Init keeps the
        ' newest ten rows, P4 to P13, and their keys stay unchanged, so P4 keeps 10004.
        Dim oDB = NewStore(sFolder, People)
        Assert.Equal(1, oDB.DeleteRowByIndex(0))
        Assert.Equal("DB is not initialized.", oDB.LastError())
        Assert.Equal(0, oDB.Init())
        Assert.Equal("P4,P5,P6,P7,P8,P9,P10,P11,P12,P13", Names(oDB))
        Dim oRow() As Object = Nothing
        Assert.Equal(0, oDB.RetrieveRowByIndex(0, oRow))
        Assert.Equal("10004", oRow(0))
    End Sub

    <Fact>
    Public Sub Uninit_ReleasesTheLockAndSavesNothing()
        Dim sFolder = NewFolder()
        Dim oDB = Insert(OpenStore(sFolder:=sFolder), "Ann")
        ' Uninit without SaveXMLDB writes no data file and removes the lock.
        Assert.Equal(0, oDB.Uninit())
        Assert.False(oDB.IsInited())
        Assert.False(File.Exists(Path.Combine(sFolder, "data.xml.lock")))
        Assert.False(File.Exists(Path.Combine(sFolder, "data.xml")))
    End Sub

    <Fact>
    Public Sub Init_OnASecondInstance_FailsWhileTheFirstHoldsTheStore()
        Dim sFolder = NewFolder()
        Dim oFirst = OpenStore(sFolder:=sFolder)
        Dim oSecond = NewStore(sFolder, People)
        Dim oWatch = Stopwatch.StartNew()
        ' The second instance waits at least nine seconds for the lock the first holds, then fails
        ' with the sharing message; once the first releases it, a new store opens.
        Assert.Equal(1, oSecond.Init())
        Assert.InRange(oWatch.Elapsed.TotalSeconds, 9, 30)
        Assert.Equal("DB file could not be accessed because of sharing concerns (data.xml).", oSecond.LastError())
        Assert.Equal(0, oFirst.Uninit())
        Assert.Equal(0, NewStore(sFolder, People).Init())
    End Sub

    <Fact>
    Public Sub InsertRow_GivesKeys_RefusesDuplicates_TrimsToMaxRecords()
        Dim oDB = OpenStore()
        Dim oRow = Person("Ann")
        ' The first key handed out is 10001, written back into the caller's array as a Long.
        Assert.Equal(0, oDB.InsertRow(oRow))
        Assert.Equal(10001L, oRow(0))
        oRow = Person("Bob")
        ' A given key is kept, and the next key handed out is one above it: 10050, then 10051.
        oRow(0) = "10050"
        Assert.Equal(0, oDB.InsertRow(oRow))
        oRow = Person("Cy")
        Assert.Equal(0, oDB.InsertRow(oRow))
        Assert.Equal(10051L, oRow(0))

        oRow = Person("Dup")
        ' Keys compare by value, so Integer 10050 clashes with the stored string "10050".
        oRow(0) = 10050
        Assert.Equal(1, oDB.InsertRow(oRow))
        Assert.Equal("Invalid data row for insert: duplicate key values not allowed (Id = 10050).", oDB.LastError())
        Assert.Equal(1, oDB.InsertRow(New Object() {Nothing, "Short"}))
        Assert.Equal("Invalid data row for insert: incorrect size.", oDB.LastError())

        ' The lowered limit applies on the next insert: four rows over a limit of two leave the
        ' newest two, Cy and Dee.
        oDB.MaxRecords = 2
        Insert(oDB, "Dee")
        Assert.Equal("Cy,Dee", Names(oDB))
    End Sub

    <Theory>
    <InlineData("", Nothing, Nothing, "Required field not present (Name).")>
    <InlineData("A", Nothing, Nothing, "Invalid value (too short: 2) for field (Name = A).")>
    <InlineData("Abcdefghijk", Nothing, Nothing, "Invalid value (too long: 10) for field (Name = Abcdefghijk).")>
    <InlineData("Ann", "2024-13-45", Nothing, "Invalid value for datetime field (Born = 2024-13-45).")>
    <InlineData("Ann", "20241345", Nothing, "Invalid value for datetime field (Born = 20241345).")>
    <InlineData("Ann", Nothing, "C", "Invalid value for coded field (Kind = C).")>
    Public Sub InsertRow_RefusesARowTheRulesReject(sName As String, sBorn As String, sKind As String, sError As String)
        ' Name is required with a length of 2 to 10, Born takes only valid dates, and Kind takes
        ' only A or B; a refused row is not stored.
        Dim oDB = OpenStore()
        Assert.Equal(1, oDB.InsertRow(Person(sName, sBorn, sKind)))
        Assert.Equal(sError, oDB.LastError())
        Assert.Equal(0L, oDB.NumRows())
    End Sub

    <Fact>
    Public Sub InsertRow_AcceptsBothDateForms_AndAnyCodeWhenAllowed()
        Dim oDB = OpenStore()
        ' Born accepts the MM/dd/yyyy and yyyyMMdd forms, which name the same day as the saved
        ' file shows, and empty strings pass for both the date and the code.
        Assert.Equal(0, oDB.InsertRow(Person("Ann", "01/10/2024", "A")))
        Assert.Equal(0, oDB.InsertRow(Person("Bob", "20240110", "B")))
        Assert.Equal(0, oDB.InsertRow(Person("Cy", "", "")))
        oDB.AllowInvalidCodes = True
        Assert.Equal(0, oDB.InsertRow(Person("Dee", Nothing, "C")))
    End Sub

    <Fact>
    Public Sub InsertRow_OnACodedFieldWithoutCodes_RefusesAnyValue()
        ' A coded field with no codes list accepts only an empty value.
        Dim oDB = OpenStore("<fields><field name=""Id"" type=""numeric"" key=""true"" listview=""true""/><field name=""Kind"" type=""alphanumeric"" coded=""true""/></fields>")
        Assert.Equal(0, oDB.InsertRow(New Object() {Nothing, ""}))
        Assert.Equal(1, oDB.InsertRow(New Object() {Nothing, "A"}))
        Assert.Equal("Invalid value for coded field (Kind = A).", oDB.LastError())
    End Sub

    <Fact>
    Public Sub UpdateRow_FindsTheRowByKey_AndAppliesTheRules()
        Dim oDB = Insert(OpenStore(), "Ann", "Bob")
        Dim oRow = Person("Bobby")
        ' UpdateRow finds the row by the key in element 0, here Bob's 10002.
        oRow(0) = 10002
        Assert.Equal(0, oDB.UpdateRow(oRow))
        Assert.Equal("Ann,Bobby", Names(oDB))

        ' A row with no key, or with a key no row has, is refused.
        Assert.Equal(1, oDB.UpdateRow(Person("Cy")))
        Assert.Equal("Invalid data row for update: empty key value.", oDB.LastError())
        oRow = Person("Cy")
        oRow(0) = 99
        Assert.Equal(1, oDB.UpdateRow(oRow))
        Assert.Equal("Invalid data row for update: key value not found (Id = 99).", oDB.LastError())
        oRow = Person("Abcdefghijk")
        oRow(0) = 10001
        ' Field rules apply to updates too; the refused update leaves Ann as she was.
        Assert.Equal(1, oDB.UpdateRow(oRow))
        Assert.Equal("Ann,Bobby", Names(oDB))
    End Sub

    <Fact>
    Public Sub DeleteRow_ByIndexAndByKey_KeepsTheOrder()
        Dim oDB = Insert(OpenStore(), "Ann", "Bob", "Cy", "Dee")
        ' Deletion closes the gap and keeps the remaining rows in insert order.
        Assert.Equal(0, oDB.DeleteRowByIndex(1))
        Assert.Equal("Ann,Cy,Dee", Names(oDB))
        Assert.Equal(0, oDB.DeleteRowByKey(10004))
        ' Deleting a key that no row has still returns 0 and removes nothing.
        Assert.Equal(0, oDB.DeleteRowByKey(12345))
        Assert.Equal("Ann,Cy", Names(oDB))
        ' Index 2 is past the end of two rows; -1 is also refused.
        Assert.Equal(1, oDB.DeleteRowByIndex(2))
        Assert.Equal("Invalid row index to delete.", oDB.LastError())
        Assert.Equal(1, oDB.DeleteRowByIndex(-1))
        Assert.Equal(0, oDB.DeleteRowByIndex(0))
        Assert.Equal(0, oDB.DeleteRowByIndex(0))
        Assert.Equal(0L, oDB.NumRows())
    End Sub

    <Fact>
    Public Sub RetrieveRow_ByIndexAndByKey()
        Dim oDB = Insert(OpenStore(), "Ann", "Bob")
        Dim oRow() As Object = Nothing
        Dim bFound As Boolean
        Assert.Equal(0, oDB.RetrieveRowByKey(10002, oRow, bFound))
        Assert.True(bFound)
        Assert.Equal("Bob", oRow(1))
        Assert.Equal(0, oDB.RetrieveRowByIndex(0, oRow))
        Assert.Equal("Ann", oRow(1))
        ' A missing key is not an error here: the call returns 0 with bFound False, whereas a bad
        ' index fails.
        Assert.Equal(0, oDB.RetrieveRowByKey(10003, oRow, bFound))
        Assert.False(bFound)
        Assert.Equal(1, oDB.RetrieveRowByIndex(2, oRow))
        Assert.Equal("Invalid row index to retrieve.", oDB.LastError())
    End Sub

    Private Shared Function Search(oDB As XmlRecordDatabase, oCriteria() As Object) As String
        Dim lMatches() As Long = Nothing
        Dim lNumMatches As Long
        Assert.Equal(0, oDB.SearchDB(oCriteria, lMatches, lNumMatches))
        ' Only the first lNumMatches entries count; an unset array gives no matches.
        Return String.Join(",", If(lMatches, {}).Take(CInt(lNumMatches)))
    End Function

    <Fact>
    Public Sub SearchDB_MatchesPrefixesIgnoringCase_AndSameDates()
        Dim oDB = OpenStore()
        oDB.InsertRow(Person("Anna", "01/10/2024"))
        oDB.InsertRow(Person("Bob", "02/10/2024"))
        oDB.InsertRow(Person("annette", "20240110"))
        oDB.InsertRow(Person("Xan"))

        ' Matches are row indexes. Text criteria match as case-blind prefixes, so ANN finds Anna
        ' and annette but not Xan.
        Assert.Equal("0,2", Search(oDB, Person("ANN")))
        ' An empty criterion matches every row.
        Assert.Equal("0,1,2,3", Search(oDB, Person("")))
        Assert.Equal("1", Search(oDB, New Object() {"10002", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}))
        ' Date criteria in either form match the same day.
        Assert.Equal("0,2", Search(oDB, Person(Nothing, "20240110")))
        Assert.Equal("0,2", Search(oDB, Person(Nothing, "01/10/2024")))
        ' When several criteria are given, all must hold.
        Assert.Equal("2", Search(oDB, Person("annette", "01/10/2024")))
    End Sub

    <Fact>
    Public Sub SearchDB_RefusesABadDate_AndCriteriaOnTextOrImages()
        Dim oDB = Insert(OpenStore(), "Ann")
        Dim lMatches() As Long = Nothing
        Dim lNumMatches As Long
        ' A date criterion that cannot be read fails the search, and criteria on text fields are
        ' refused.
        Assert.Equal(1, oDB.SearchDB(Person(Nothing, "tomorrow"), lMatches, lNumMatches))
        Assert.Equal("Invalid search value for datetime field (Born = tomorrow).", oDB.LastError())
        Dim oCriteria = Person(Nothing)
        oCriteria(4) = "note"
        Assert.Equal(1, oDB.SearchDB(oCriteria, lMatches, lNumMatches))
        Assert.Equal("Invalid search value for text field (text fields cannot be used for search criteria).", oDB.LastError())
    End Sub

    <Fact>
    Public Sub FillListView_ShowsNewestFirst_ColouredByLVColor()
        Dim oDB = OpenStore()
        oDB.InsertRow(Person("Ann", sColor:="red"))
        oDB.InsertRow(Person("Bob", sColor:="Green"))
        oDB.InsertRow(Person("Cy", sColor:="YELLOW"))
        oDB.InsertRow(Person("Dee", sColor:="blue"))
        Using oLV As New ListView()
            Assert.Equal(0, oDB.FillListView(oLV))
            ' Columns come from the fields marked listview, titled by prompt where one is set,
            ' with widths from listviewwidth.
            Assert.Equal({"Id", "Full name", "Born"}, oLV.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Text))
            Assert.Equal(50, oLV.Columns(0).Width)
            ' The newest row comes first.
            Assert.Equal({"10004", "10003", "10002", "10001"}, oLV.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
            Assert.Equal("Cy", oLV.Items(1).SubItems(1).Text)
            ' LVColor names match without regard to case: red gives Pink, Green gives PaleGreen
            ' and YELLOW gives LightYellow, while blue leaves the list's own back colour.
            Assert.Equal({oLV.BackColor, Color.LightYellow, Color.PaleGreen, Color.Pink}, oLV.Items.Cast(Of ListViewItem).Select(Function(i) i.BackColor))

            ' With a small image list, the list gains a leading column with empty text, which
            ' moves the key to the first sub-item. Each colour also gets an image index: Green 0,
            ' red 1, YELLOW 2.
            oLV.SmallImageList = New ImageList()
            Assert.Equal(0, oDB.FillListView(oLV))
            Assert.Equal(4, oLV.Columns.Count)
            Assert.Equal({"", "10004"}, {oLV.Items(0).Text, oLV.Items(0).SubItems(1).Text})
            Assert.Equal({1, 0, 2}, {oLV.Items(3).ImageIndex, oLV.Items(2).ImageIndex, oLV.Items(1).ImageIndex})
        End Using
    End Sub

    <Fact>
    Public Sub FillListViewWithSearchMatches_ListsTheMatchesInOrder()
        Dim oDB = Insert(OpenStore(), "Ann", "Bob", "Anna")
        Dim lMatches() As Long = Nothing
        Dim lNumMatches As Long
        ' Searching for an matches Ann and Anna at indexes 0 and 2, listed below in that order.
        Assert.Equal(0, oDB.SearchDB(Person("an"), lMatches, lNumMatches))
        Using oLV As New ListView()
            Assert.Equal(0, oDB.FillListViewWithSearchMatches(oLV, lMatches, lNumMatches))
            Assert.Equal({"10001", "10003"}, oLV.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
            Assert.Equal("Anna", oLV.Items(1).SubItems(1).Text)
            ' A match index past the last row fails.
            Assert.Equal(1, oDB.FillListViewWithSearchMatches(oLV, {7L}, 1))
        End Using
    End Sub

    <Fact>
    Public Sub SaveXMLDB_ThenInit_BringsTheSameRowsBack()
        Dim sFolder = NewFolder()
        Dim oDB = OpenStore(sFolder:=sFolder)
        Dim oRow = Person("Ann", "20240110", "B", "RED")
        oRow(4) = "line one" & vbCrLf & "line two"
        oRow(5) = SmallPng()
        oDB.InsertRow(oRow)
        oDB.InsertRow(Person("Bob"))
        Assert.Equal(0, oDB.SaveXMLDB())
        Assert.Equal(0, oDB.Uninit())
        Dim sFile = File.ReadAllText(Path.Combine(sFolder, "data.xml"))
        ' The yyyyMMdd date is saved as 01/10/2024, and the image as Base64 text.
        Assert.Contains(">01/10/2024<", sFile)
        Assert.Contains(Convert.ToBase64String(SmallPng()), sFile)

        oDB = NewStore(sFolder, People)
        Assert.Equal(0, oDB.Init())
        Dim oBack() As Object = Nothing
        Assert.Equal(0, oDB.RetrieveRowByIndex(0, oBack))
        ' Reloaded values are strings, the key included; the CRLF text and the image bytes come
        ' back unchanged.
        Assert.Equal(New Object() {"10001", "Ann", "01/10/2024", "B", oRow(4), oRow(5), "RED"}, oBack)
        Assert.Equal("Ann,Bob", Names(oDB))
    End Sub

    Private Shared Function Describe(oField As XmlRecordDatabase.SchemaField) As String
        ' Flattens each public field of SchemaField into one string, joining arrays with slashes,
        ' so that two field lists compare by value.
        Return String.Join("|", oField.GetType().GetFields().Select(Function(f) If(TypeOf f.GetValue(oField) Is String(), String.Join("/", CType(f.GetValue(oField), String())), CStr(f.GetValue(oField)))))
    End Function

    <Fact>
    Public Sub AddCodeToSchema_AddsOnceToCodedFields_AndSaveXMLDBSchemaRoundTrips()
        Dim sFolder = NewFolder()
        Dim oDB = OpenStore(sFolder:=sFolder)
        Assert.Equal(0, oDB.AddCodeToSchema("Kind", "C"))
        ' Adding a code that is already present changes nothing.
        Assert.Equal(0, oDB.AddCodeToSchema("Kind", "C"))
        Assert.Equal({"A", "B", "C"}, oDB.Fields()(3).sCodes)
        Assert.Equal(1, oDB.AddCodeToSchema("Name", "C"))
        Assert.Equal("Field is not coded field: Name", oDB.LastError())
        Assert.Equal(1, oDB.AddCodeToSchema("Colour", "C"))
        Assert.Equal("FieldName not found: Colour", oDB.LastError())

        Assert.Equal(0, oDB.SaveXMLDBSchema())
        Assert.Equal(0, oDB.Uninit())
        ' The saved schema.xml is read and written back into the same folder, so the reload checks
        ' what SaveXMLDBSchema wrote.
        Dim oAgain = NewStore(sFolder, File.ReadAllText(Path.Combine(sFolder, "schema.xml")))
        Assert.Equal(0, oAgain.Init())
        Assert.Equal(oDB.Fields().Select(AddressOf Describe), oAgain.Fields().Select(AddressOf Describe))
        ' The added code C survives the reload and passes the code check.
        Assert.Equal(0, oAgain.InsertRow(Person("Ann", sKind:="C")))
    End Sub

    <Fact>
    Public Sub FieldHelpers_MatchNamesIgnoringCase_AndCheckCodes()
        Dim oDB = OpenStore()
        Dim lIndex As Long
        ' Field names match without regard to case.
        Assert.Equal(0, oDB.GetFieldIndex("bORN", lIndex))
        Assert.Equal(2L, lIndex)
        Assert.Equal(1, oDB.GetFieldIndex("Age", lIndex))
        Assert.Equal("Invalid field name (Age).", oDB.LastError())
        Dim lMaxLength As Long
        Assert.Equal(0, oDB.GetFieldMaxLen("name", lMaxLength))
        Assert.Equal(10L, lMaxLength)

        Dim oRow = Person(Nothing)
        Dim oValue As Object = Nothing
        Assert.Equal(0, oDB.SetFieldValue("NAME", "Ann", oRow))
        Assert.Equal(0, oDB.GetFieldValue("name", oValue, oRow))
        Assert.Equal("Ann", oValue)
        Assert.Equal(0, oDB.SetFieldValue("kind", "B", oRow))
        ' A refused value leaves the row as it was, with B.
        Assert.Equal(1, oDB.SetFieldValue("kind", "C", oRow))
        Assert.Equal("Invalid value for coded field (Kind = C).", oDB.LastError())
        Assert.Equal("B", oRow(3))
        oDB.AllowInvalidCodes = True
        Assert.Equal(0, oDB.SetFieldValue("kind", "C", oRow))
        Assert.Equal("C", oRow(3))
    End Sub
End Class
