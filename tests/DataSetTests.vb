''' <summary>
''' Exercises the typed testDataSet through xUnit facts and theories. Sample builds one fixed set:
''' Ann with phones 555-1 and 555-2, then Bob with none. AssertSample checks that exact shape, so
''' each copy, clone or round trip is compared against the same picture. Keys are handed out
''' negatively in insertion order, so Ann is -1 and Bob -2, and in Phones the FindByID2 key gives
''' 555-1 as -1 and 555-2 as -2. The other tests cover null handling, key constraints, typed row
''' events, cloning, and XML, XmlSerializer and BinaryFormatter round trips.
''' </summary>
Public Class DataSetTests

    Private Shared Function Sample() As testDataSet
        Dim ds As New testDataSet()
        Dim ann = ds.People.AddPeopleRow("Ann")
        ds.Phones.AddPhonesRow(ann, "555-1")
        ds.Phones.AddPhonesRow(ann, "555-2")
        ds.People.AddPeopleRow("Bob")
        Return ds
    End Function

    Private Shared Sub AssertSample(ds As testDataSet)
        Assert.Equal(2, ds.People.Count)
        Dim ann = ds.People.FindByID(-1)
        Assert.Equal("Ann", ann.PersonName)
        Assert.Equal({"555-1", "555-2"}, ann.GetPhonesRows().Select(Function(p) p.Phone))
        ' Assert.Same shows that the relation returns the very row object held in People, not an
        ' equal copy.
        Assert.Same(ann, ds.Phones.FindByID2(-2).PeopleRow)
        Assert.Empty(ds.People.FindByID(-2).GetPhonesRows())
    End Sub

    <Fact>
    Public Sub KeepsPeople()
        Dim ds As New testDataSet()
        Dim ann = ds.People.AddPeopleRow("Ann")
        Dim bob = ds.People.NewPeopleRow()
        bob.PersonName = "Bob"
        ds.People.AddPeopleRow(bob)
        ' A row made with NewPeopleRow and added later still takes the next key, -2, after Ann's
        ' -1.
        Assert.Equal({-1, -2}, {ann.ID, bob.ID})
        Assert.Equal(2, ds.People.Count)
        Assert.Same(bob, ds.People(1))
        Assert.Equal({"Ann", "Bob"}, ds.People.Select(Function(p) p.PersonName))
        Assert.Same(bob, ds.People.FindByID(-2))
        ' A key that is not present gives Nothing instead of an exception.
        Assert.Null(ds.People.FindByID(7))
        ds.People.RemovePeopleRow(ann)
        Assert.Equal(1, ds.People.Count)
        Assert.Null(ds.People.FindByID(-1))
    End Sub

    <Fact>
    Public Sub PeopleRulesRefuseBadRowsAndNullNames()
        Dim ds As New testDataSet()
        ' 255 characters is the longest name accepted; the 256-character name below throws
        ' ArgumentException.
        Dim row = ds.People.AddPeopleRow(New String("x"c, 255))
        Assert.False(row.IsPersonNameNull())
        row.SetPersonNameNull()
        Assert.True(row.IsPersonNameNull())
        ' The typed getter throws on a null value, so callers must test IsPersonNameNull first.
        Assert.Throws(Of Data.StrongTypingException)(Function() row.PersonName)
        Assert.Throws(Of ArgumentException)(Function() ds.People.AddPeopleRow(New String("x"c, 256)))
        Dim twin = ds.People.NewPeopleRow()
        ' Copying Ann's key breaks the unique key, and the failed add leaves the count at 1.
        twin.ID = row.ID
        Assert.Throws(Of Data.ConstraintException)(Sub() ds.People.AddPeopleRow(twin))
        Assert.Equal(1, ds.People.Count)
    End Sub

    <Fact>
    Public Sub KeepsEachPersonsPhones()
        Dim ds = Sample()
        AssertSample(ds)
        Dim bob = ds.People.FindByID(-2)
        ' Passing Nothing as the parent leaves the foreign key null until PeopleRow is assigned,
        ' which then sets ID to Bob's -2.
        Dim loose = ds.Phones.AddPhonesRow(Nothing, "555-3")
        Assert.True(loose.IsIDNull())
        Assert.Null(loose.PeopleRow)
        Assert.Throws(Of Data.StrongTypingException)(Function() loose.ID)
        loose.PeopleRow = bob
        Assert.Equal(-2, loose.ID)
        Assert.Same(loose, bob.GetPhonesRows().Single())
        Assert.False(loose.IsPhoneNull())
        loose.SetPhoneNull()
        Assert.True(loose.IsPhoneNull())
        ds.Phones.RemovePhonesRow(loose)
        ' The loose phone was the third one added, so its key was -3.
        Assert.Null(ds.Phones.FindByID2(-3))
        Assert.Empty(bob.GetPhonesRows())
    End Sub

    <Fact>
    Public Sub RaisesTypedRowEvents()
        Dim ds As New testDataSet()
        Dim seen As New List(Of String)
        AddHandler ds.People.PeopleRowChanging, Sub(s, e) seen.Add("People Changing " & e.Action.ToString() & " " & e.Row.PersonName)
        AddHandler ds.People.PeopleRowChanged, Sub(s, e) seen.Add("People Changed " & e.Action.ToString() & " " & e.Row.PersonName)
        AddHandler ds.People.PeopleRowDeleting, Sub(s, e) seen.Add("People Deleting " & e.Action.ToString() & " " & e.Row.PersonName)
        ' The Deleted handlers leave out the row's values because a deleted row's current values
        ' can no longer be read.
        AddHandler ds.People.PeopleRowDeleted, Sub(s, e) seen.Add("People Deleted " & e.Action.ToString())
        AddHandler ds.Phones.PhonesRowChanging, Sub(s, e) seen.Add("Phones Changing " & e.Action.ToString() & " " & e.Row.Phone)
        AddHandler ds.Phones.PhonesRowChanged, Sub(s, e) seen.Add("Phones Changed " & e.Action.ToString() & " " & e.Row.Phone)
        AddHandler ds.Phones.PhonesRowDeleting, Sub(s, e) seen.Add("Phones Deleting " & e.Action.ToString() & " " & e.Row.Phone)
        AddHandler ds.Phones.PhonesRowDeleted, Sub(s, e) seen.Add("Phones Deleted " & e.Action.ToString())
        Dim ann = ds.People.AddPeopleRow("Ann")
        Dim phone = ds.Phones.AddPhonesRow(ann, "555-1")
        ' Changing comes before Changed for each row, with Action Add, and Ann's events come first
        ' because she is added first.
        Assert.Equal({"People Changing Add Ann", "People Changed Add Ann",
                      "Phones Changing Add 555-1", "Phones Changed Add 555-1"}, seen)
        ' Committing the adds first means the deletes below act on unchanged rows.
        ds.AcceptChanges()
        seen.Clear()
        phone.Delete()
        ann.Delete()
        Assert.Equal({"Phones Deleting Delete 555-1", "Phones Deleted Delete",
                      "People Deleting Delete Ann", "People Deleted Delete"}, seen)
    End Sub

    <Fact>
    Public Sub MakesTypedCopies()
        Dim ds = Sample()
        ' Clone keeps the typed schema and the relation but no rows, as the phone lookup on the
        ' empty copy shows.
        Dim empty = Assert.IsType(Of testDataSet)(ds.Clone())
        Assert.Equal(0, empty.People.Count)
        empty.Phones.AddPhonesRow(empty.People.AddPeopleRow("Cy"), "555-9")
        Assert.Equal("555-9", empty.People(0).GetPhonesRows().Single().Phone)
        AssertSample(Assert.IsType(Of testDataSet)(ds.Copy()))
        Dim people = Assert.IsType(Of testDataSet.PeopleDataTable)(ds.People.Clone())
        Assert.Equal(0, people.Count)
        Dim cy = people.AddPeopleRow("Cy")
        Assert.Same(cy, people.FindByID(cy.ID))
        ' Copying the People table alone carries Ann's row but not the Phones table, so her copy
        ' has no phones.
        Dim copy = Assert.IsType(Of testDataSet.PeopleDataTable)(ds.People.Copy())
        Assert.Equal("Ann", copy.FindByID(-1).PersonName)
        Assert.Empty(copy.FindByID(-1).GetPhonesRows())
        Assert.Equal("555-2", Assert.IsType(Of testDataSet.PhonesDataTable)(ds.Phones.Copy()).FindByID2(-2).Phone)
    End Sub

    <Fact>
    Public Sub WritesAndReadsXmlWithSchema()
        Dim writer As New StringWriter()
        ' ReadXml then rebuilds the rows with their original keys, which AssertSample checks as -1
        ' and -2.
        Sample().WriteXml(writer, Data.XmlWriteMode.WriteSchema)
        Dim back As New testDataSet()
        back.ReadXml(New StringReader(writer.ToString()))
        AssertSample(back)
    End Sub

    <Theory>
    <InlineData(Data.SchemaSerializationMode.IncludeSchema)>
    <InlineData(Data.SchemaSerializationMode.ExcludeSchema)>
    Public Sub RoundTripsThroughXmlSerializer(mode As Data.SchemaSerializationMode)
        Dim ds = Sample()
        ' Both modes must give back the same rows through XmlSerializer.
        ds.SchemaSerializationMode = mode
        Dim serializer As New XmlSerializer(GetType(testDataSet))
        Dim writer As New StringWriter()
        serializer.Serialize(writer, ds)
        AssertSample(CType(serializer.Deserialize(New StringReader(writer.ToString())), testDataSet))
    End Sub

    <Fact>
    Public Sub GivesTypedTableSchemaOnce()
        Dim schemas As New Xml.Schema.XmlSchemaSet()
        Dim type = testDataSet.PeopleDataTable.GetTypedTableSchema(schemas)
        ' The returned type names the table class through a fixed tableTypeName attribute.
        Assert.Equal("PeopleDataTable", type.Attributes.OfType(Of Xml.Schema.XmlSchemaAttribute)().Single(Function(a) a.Name = "tableTypeName").FixedValue)
        Assert.True(schemas.Contains("http://tempuri.org/testDataSet.xsd"))
        testDataSet.PhonesDataTable.GetTypedTableSchema(schemas)
        ' Phones shares the data set's namespace, so its schema is not added a second time and the
        ' count stays 1.
        Assert.Equal(1, schemas.Count)
    End Sub

    Private Shared Function BinaryRoundTrip(Of T)(value As T) As T
        Dim stream As New MemoryStream()
        Dim formatter As New BinaryFormatter()
        formatter.Serialize(stream, value)
        ' The stream is rewound so that Deserialize reads from the start rather than from the end
        ' of what was written.
        stream.Position = 0
        Return CType(formatter.Deserialize(stream), T)
    End Function

    <Theory>
    <InlineData(Data.SchemaSerializationMode.IncludeSchema)>
    <InlineData(Data.SchemaSerializationMode.ExcludeSchema)>
    Public Sub RoundTripsThroughBinaryFormatter(mode As Data.SchemaSerializationMode)
        Dim ds = Sample()
        ds.SchemaSerializationMode = mode
        AssertSample(Assert.IsType(Of testDataSet)(BinaryRoundTrip(ds)))
    End Sub

    <Fact>
    Public Sub RoundTripsTableThroughBinaryFormatter()
        Dim people = Assert.IsType(Of testDataSet.PeopleDataTable)(BinaryRoundTrip(Sample().People))
        Assert.Equal("Bob", people.FindByID(-2).PersonName)
        ' The restored table keeps its key counter, so the next row gets -3 after -1 and -2.
        Assert.Equal(-3, people.AddPeopleRow("Cy").ID)
    End Sub
End Class
