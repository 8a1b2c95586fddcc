''' <summary>
''' Tests for the typed metadataDataSet and its DataTable1 book table. Shared helpers build a
''' two-book set and check its contents, and each test sends that set, or a table it builds itself,
''' through one path before checking again. The paths are adding rows, null handling of optional
''' fields, typed row events, XML with schema, XmlSerializer for the set and for the table alone,
''' Clone against Copy, and ISerializable.
''' </summary>
Public Class MetadataDataSetTests

    ''' <summary>
    ''' Carries a time of day as well as a date, so a round trip that keeps only the date fails the
    ''' equality check.
    ''' </summary>
    Private Shared ReadOnly Modified As New Date(2024, 3, 5, 10, 30, 0)

    ' Two books: one with every field, one with no comments, path or date.
    Private Shared Function TwoBooks() As metadataDataSet
        Dim ds As New metadataDataSet()
        ds.DataTable1.AddDataTable1Row("Dune", "Frank Herbert", "Dune", 1.5F, "Spice", "Frank Herbert/Dune (1)", Modified)
        ' Built field by field, leaving text, path, last_modified and Expr1 unset so the tests can
        ' see what the table puts in them.
        Dim row As metadataDataSet.DataTable1Row = ds.DataTable1.NewDataTable1Row()
        row.title = "Emma"
        row.name = "Jane Austen"
        row.series_index = 2.0F
        ds.DataTable1.AddDataTable1Row(row)
        Return ds
    End Function

    ''' <summary>
    ''' Checks every field of the first book but only the title and missing date of the second; id
    ''' -1 is what the table gives the first row added.
    ''' </summary>
    Private Shared Sub AssertTwoBooks(ByVal ds As metadataDataSet)
        Assert.NotNull(ds.DataTable1)
        Assert.Equal(2, ds.DataTable1.Count)
        Dim first As metadataDataSet.DataTable1Row = ds.DataTable1(0)
        Assert.Equal("Dune", first.title)
        Assert.Equal("Frank Herbert", first.name)
        Assert.Equal(1.5F, first.series_index)
        Assert.Equal("Spice", first.text)
        Assert.Equal("Frank Herbert/Dune (1)", first.path)
        Assert.Equal(Modified, first.last_modified)
        Assert.Equal(-1L, first.id)
        Assert.Equal("Emma", ds.DataTable1(1).title)
        Assert.True(ds.DataTable1(1).Islast_modifiedNull())
    End Sub

    <Fact>
    Public Sub FillsTheBookTableAndRefusesARowWithoutTitle()
        Dim ds As metadataDataSet = TwoBooks()
        AssertTwoBooks(ds)
        ' The second row added gets id -2, one step below the first.
        Assert.Equal(-2L, ds.DataTable1(1).id)
        Assert.Equal("Jane Austen", ds.DataTable1(1).name)

        Dim untitled As metadataDataSet.DataTable1Row = ds.DataTable1.NewDataTable1Row()
        untitled.name = "Anonymous"
        untitled.series_index = 1.0F
        ' title refuses null, so the add throws and the table still holds two rows.
        Assert.Throws(Of NoNullAllowedException)(Sub() ds.DataTable1.AddDataTable1Row(untitled))
        Assert.Equal(2, ds.DataTable1.Count)
    End Sub

    <Fact>
    Public Sub EmptyFieldsGiveTheirDefaults()
        Dim ds As metadataDataSet = TwoBooks()
        Dim full As metadataDataSet.DataTable1Row = ds.DataTable1(0)
        Dim bare As metadataDataSet.DataTable1Row = ds.DataTable1(1)

        Assert.False(full.IstextNull())
        Assert.False(full.IspathNull())
        Assert.False(full.Islast_modifiedNull())
        ' Unset text and path report null yet read back as String.Empty, while reading an unset
        ' last_modified throws, so callers must test Islast_modifiedNull first, as Program does.
        Assert.True(bare.IstextNull())
        Assert.True(bare.IspathNull())
        Assert.Equal(String.Empty, bare.text)
        Assert.Equal(String.Empty, bare.path)
        Assert.Throws(Of StrongTypingException)(Function() bare.last_modified)

        ' Expr1 gets a two-quote string when the row is made, so it is not null; after
        ' SetExpr1Null its getter still returns that string instead of throwing.
        Assert.False(bare.IsExpr1Null())
        Assert.Equal("""""", bare.Expr1)
        full.SetExpr1Null()
        Assert.True(full.IsExpr1Null())
        Assert.Equal("""""", full.Expr1)
    End Sub

    <Fact>
    Public Sub RaisesTypedRowEvents()
        Dim table As metadataDataSet.DataTable1DataTable = New metadataDataSet().DataTable1
        Dim dune As metadataDataSet.DataTable1Row = table.NewDataTable1Row()
        Dim emma As metadataDataSet.DataTable1Row = table.NewDataTable1Row()
        Dim seen As New List(Of String)
        ' Matches rows by reference, so each recorded event names the row it came from.
        Dim which As Func(Of Object, String) = Function(r) If(r Is dune, "Dune ", If(r Is emma, "Emma ", "? "))
        AddHandler table.DataTable1RowChanged, Sub(sender, e) seen.Add("Changed " & which(e.Row) & e.Action.ToString())
        AddHandler table.DataTable1RowDeleting, Sub(sender, e) seen.Add("Deleting " & which(e.Row) & e.Action.ToString())
        AddHandler table.DataTable1RowDeleted, Sub(sender, e) seen.Add("Deleted " & which(e.Row) & e.Row.RowState.ToString())

        dune.title = "Dune"
        dune.name = "Frank Herbert"
        dune.series_index = 1.0F
        table.AddDataTable1Row(dune)
        ' Changing a row already in the table raises Changed with the Change action.
        dune.title = "Dune Messiah"
        emma.title = "Emma"
        emma.name = "Jane Austen"
        emma.series_index = 1.0F
        table.AddDataTable1Row(emma)
        ' AcceptChanges raises Commit for each row, in the order the rows were added.
        table.AcceptChanges()
        ' Delete raises Deleting, then Deleted with RowState Deleted, and leaves dune counted in
        ' the table until changes are accepted, which is why Count ends at 1.
        dune.Delete()
        ' RemoveDataTable1Row deletes and then commits, giving a third event for emma and leaving
        ' it Detached.
        table.RemoveDataTable1Row(emma)

        Assert.Equal(New String() {
            "Changed Dune Add",
            "Changed Dune Change",
            "Changed Emma Add",
            "Changed Dune Commit",
            "Changed Emma Commit",
            "Deleting Dune Delete",
            "Deleted Dune Deleted",
            "Deleting Emma Delete",
            "Deleted Emma Deleted",
            "Changed Emma Commit"}, seen.ToArray())
        Assert.Equal(DataRowState.Detached, emma.RowState)
        Assert.Equal(1, table.Count)
    End Sub

    <Fact>
    Public Sub SavesAndLoadsXmlWithSchema()
        Dim stream As New MemoryStream()
        TwoBooks().WriteXml(stream, XmlWriteMode.WriteSchema)
        ' Rewinds the stream so ReadXml starts at the written schema.
        stream.Position = 0
        Dim loaded As New metadataDataSet()
        loaded.ReadXml(stream)
        AssertTwoBooks(loaded)
    End Sub

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub RoundTripsThroughXmlSerializer(ByVal mode As SchemaSerializationMode)
        Dim ds As metadataDataSet = TwoBooks()
        ' Both modes must give back the same rows through XmlSerializer.
        ds.SchemaSerializationMode = mode
        Dim serializer As New XmlSerializer(GetType(metadataDataSet))
        Dim writer As New StringWriter()
        serializer.Serialize(writer, ds)
        AssertTwoBooks(CType(serializer.Deserialize(New StringReader(writer.ToString())), metadataDataSet))
    End Sub

    <Fact>
    Public Sub SerializesTheTableAloneWithItsSchema()
        Dim books As New metadataDataSet.DataTable1DataTable()
        ' The table is serialized on its own, outside any metadataDataSet.
        books.AddDataTable1Row("Dune", "Frank Herbert", "Dune", 1.5F, "Spice", "", Modified)
        books.AddDataTable1Row("Emma", "Jane Austen", "Emma", 2.0F, "", "", Modified)
        Dim serializer As New XmlSerializer(GetType(metadataDataSet.DataTable1DataTable))
        Dim writer As New StringWriter()
        serializer.Serialize(writer, books)
        Dim table As metadataDataSet.DataTable1DataTable = CType(serializer.Deserialize(New StringReader(writer.ToString())), metadataDataSet.DataTable1DataTable)
        Assert.Equal(2, table.Count)
        Assert.Equal("Frank Herbert", table(0).name)
        Assert.Equal(1.5F, table(0).series_index)

        Dim xs As New XmlSchemaSet()
        Dim type As XmlSchemaComplexType = metadataDataSet.DataTable1DataTable.GetTypedTableSchema(xs)
        ' Calling twice must still leave exactly one schema in the set, keyed by the dataset
        ' namespace.
        metadataDataSet.DataTable1DataTable.GetTypedTableSchema(xs)
        Assert.Equal(1, xs.Count)
        Assert.True(xs.Contains("http://tempuri.org/metadataDataSet.xsd"))
        ' The second attribute of the returned type holds the table type name as its fixed value.
        Assert.Equal("DataTable1DataTable", CType(type.Attributes(1), XmlSchemaAttribute).FixedValue)
    End Sub

    <Fact>
    Public Sub CloneKeepsTheSchemaAndCopyTheRows()
        Dim ds As metadataDataSet = TwoBooks()
        ds.SchemaSerializationMode = SchemaSerializationMode.ExcludeSchema
        ' Clone keeps the schema and serialization mode but no rows; Copy, below, brings the rows
        ' too.
        Dim cln As metadataDataSet = CType(ds.Clone(), metadataDataSet)
        Assert.NotNull(cln.DataTable1)
        Assert.Equal(0, cln.DataTable1.Count)
        Assert.Equal(SchemaSerializationMode.ExcludeSchema, cln.SchemaSerializationMode)
        AssertTwoBooks(CType(ds.Copy(), metadataDataSet))
    End Sub

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub RoundTripsThroughISerializable(ByVal mode As SchemaSerializationMode)
        Dim ds As metadataDataSet = TwoBooks()
        ds.SchemaSerializationMode = mode
        Dim info As New SerializationInfo(GetType(metadataDataSet), New FormatterConverter())
        Dim context As New StreamingContext(StreamingContextStates.All)
        CType(ds, ISerializable).GetObjectData(info, context)
        ' The restoring constructor is non-public, so reflection reaches it with the info and
        ' context just filled.
        Dim restored As Object = Activator.CreateInstance(GetType(metadataDataSet), BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Object() {info, context}, Nothing)
        AssertTwoBooks(CType(restored, metadataDataSet))
    End Sub
End Class
