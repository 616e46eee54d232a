Imports System.Data
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports WindowsApplication1
Imports Xunit

''' <summary>
''' These tests cover the typed rice data set: its column layout, adding, finding and removing rows,
''' null fields, typed row events, and round trips through an XML file, XmlSerializer,
''' BinaryFormatter, Clone and Copy.
''' </summary>
Public Class DataRiceMarketDataSetTests

    ''' <summary>
    ''' This builds a set with rows R1 (Jasmine, kg) and R2 (Basmati, bag). AcceptChanges marks both
    ''' rows Unchanged before any test uses them.
    ''' </summary>
    Private Shared Function Filled() As DataRiceMarketDataSet
        Dim ds As New DataRiceMarketDataSet()
        ds.DRice.AddDRiceRow("R1", "Jasmine", "kg")
        ds.DRice.AddDRiceRow("R2", "Basmati", "bag")
        ds.AcceptChanges()
        Return ds
    End Function

    ''' <summary>
    ''' This holds the shared expectation for the rows Filled adds, so every round-trip test checks
    ''' the same three facts.
    ''' </summary>
    Private Shared Sub AssertRice(ByVal table As DataRiceMarketDataSet.DRiceDataTable)
        Assert.Equal(2, table.Count)
        Assert.Equal("Jasmine", table.FindByid("R1").name)
        Assert.Equal("bag", table.FindByid("R2").unit)
    End Sub

    <Fact>
    Public Sub LaysOutTheDRiceTable()
        Dim table = New DataRiceMarketDataSet().DRice
        Assert.Equal("DRice", table.TableName)
        ' id is the only primary key column, which FindByid and the duplicate-id check rely on.
        Assert.Equal(New DataColumn() {table.idColumn}, table.PrimaryKey)
        Assert.False(table.idColumn.AllowDBNull)
        Assert.Equal(5, table.idColumn.MaxLength)
        Assert.True(table.nameColumn.AllowDBNull)
        Assert.Equal(255, table.nameColumn.MaxLength)
        Assert.True(table.unitColumn.AllowDBNull)
        Assert.Equal(255, table.unitColumn.MaxLength)
    End Sub

    <Fact>
    Public Sub AddsRiceItemsBothWays()
        Dim table = New DataRiceMarketDataSet().DRice
        table.AddDRiceRow("R1", "Jasmine", "kg")
        Dim row = table.NewDRiceRow()
        row.id = "R2"
        row.name = "Basmati"
        table.AddDRiceRow(row)
        Assert.Equal(2, table.Count)
        ' The row built with NewDRiceRow is appended as the second row. Its unit was never set, so
        ' it holds DBNull.
        Assert.Same(row, table(1))
        Assert.True(row.IsunitNull())
    End Sub

    <Fact>
    Public Sub RefusesDuplicateMissingAndOverlongIds()
        Dim table = Filled().DRice
        ' Each bad add throws and no row is kept, so the count stays at 2. The duplicate R1 breaks
        ' the key, Nothing breaks AllowDBNull False, and R123456 has 7 characters against a
        ' MaxLength of 5.
        Assert.Throws(Of ConstraintException)(Sub() table.AddDRiceRow("R1", "Other", "kg"))
        Assert.Throws(Of NoNullAllowedException)(Sub() table.AddDRiceRow(Nothing, "Other", "kg"))
        Assert.Throws(Of ArgumentException)(Sub() table.AddDRiceRow("R123456", "Other", "kg"))
        Assert.Equal(2, table.Count)
    End Sub

    <Fact>
    Public Sub FindsAnItemByItsId()
        Dim table = Filled().DRice
        Assert.Equal("Basmati", table.FindByid("R2").name)
        ' An unknown key gives Nothing instead of throwing.
        Assert.Null(table.FindByid("R9"))
    End Sub

    <Fact>
    Public Sub ReadsAndChangesFields()
        Dim row = Filled().DRice.FindByid("R1")
        row.name = "Sticky"
        row.unit = "sack"
        Assert.Equal("Sticky", row.name)
        Assert.Equal("sack", row.unit)
        Assert.False(row.IsnameNull())
        row.SetnameNull()
        row.SetunitNull()
        Assert.True(row.IsnameNull())
        Assert.True(row.IsunitNull())
    End Sub

    <Fact>
    Public Sub ReadingANullFieldRaisesStrongTypingException()
        ' AddDRiceRow accepts Nothing for the nullable name and unit. The typed getters then throw
        ' instead of returning Nothing, so callers check IsnameNull or IsunitNull first.
        Dim row = Filled().DRice.AddDRiceRow("R3", Nothing, Nothing)
        Assert.Throws(Of StrongTypingException)(Function() row.name)
        Assert.Throws(Of StrongTypingException)(Function() row.unit)
    End Sub

    <Fact>
    Public Sub RemovesAnItem()
        Dim table = Filled().DRice
        table.RemoveDRiceRow(table.FindByid("R1"))
        Assert.Equal(1, table.Count)
        Assert.Null(table.FindByid("R1"))
    End Sub

    <Fact>
    Public Sub RaisesTypedRowEvents()
        Dim table = New DataRiceMarketDataSet().DRice
        Dim seen As New List(Of String)
        AddHandler table.DRiceRowChanging, Sub(s, e) seen.Add("Changing " & e.Action.ToString() & " " & e.Row.id)
        AddHandler table.DRiceRowChanged, Sub(s, e) seen.Add("Changed " & e.Action.ToString() & " " & e.Row.id)
        AddHandler table.DRiceRowDeleting, Sub(s, e) seen.Add("Deleting " & e.Action.ToString() & " " & e.Row.id)
        ' After Delete the row has no current version, so this handler reads id from the Original
        ' version.
        AddHandler table.DRiceRowDeleted, Sub(s, e) seen.Add("Deleted " & e.Action.ToString() & " " & e.Row("id", DataRowVersion.Original).ToString())
        Dim row = table.AddDRiceRow("R1", "Jasmine", "kg")
        ' Committing the row raises a Changing/Changed pair with Action Commit, which falls
        ' between the Add and Delete pairs in the expected list.
        row.AcceptChanges()
        row.Delete()
        Assert.Equal(New String() {"Changing Add R1", "Changed Add R1", "Changing Commit R1", "Changed Commit R1", "Deleting Delete R1", "Deleted Delete R1"}, seen)
    End Sub

    <Fact>
    Public Sub SavesToAndLoadsFromAnXmlFile()
        ' GetTempFileName creates the file, and the Finally block deletes it even if an assertion
        ' fails.
        Dim path = System.IO.Path.GetTempFileName()
        Try
            Filled().WriteXml(path)
            Dim loaded As New DataRiceMarketDataSet()
            loaded.ReadXml(path)
            AssertRice(loaded.DRice)
        Finally
            File.Delete(path)
        End Try
    End Sub

    Private Shared Function ThroughXmlSerializer(Of T)(ByVal value As T) As T
        Dim serializer As New XmlSerializer(GetType(T))
        Dim writer As New StringWriter()
        serializer.Serialize(writer, value)
        ' The value is written to a string and read back with the same serializer, which returns a
        ' new T.
        Return CType(serializer.Deserialize(New StringReader(writer.ToString())), T)
    End Function

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub PassesThroughXmlSerializer(ByVal mode As SchemaSerializationMode)
        Dim ds = Filled()
        ' The rows must survive the trip with or without the schema included.
        ds.SchemaSerializationMode = mode
        AssertRice(ThroughXmlSerializer(ds).DRice)
    End Sub

    <Fact>
    Public Sub PassesTheTableThroughXmlSerializer()
        Dim table As New DataRiceMarketDataSet.DRiceDataTable()
        table.AddDRiceRow("R1", "Jasmine", "kg")
        table.AddDRiceRow("R2", "Basmati", "bag")
        AssertRice(ThroughXmlSerializer(table))
    End Sub

    <Fact>
    Public Sub PublishesTheTypedSchemasOnce()
        Dim schemas As New XmlSchemaSet()
        DataRiceMarketDataSet.GetTypedDataSetSchema(schemas)
        ' Calling this twice on one schema set must still leave a single schema for the data set's
        ' namespace, as the assertion below checks.
        DataRiceMarketDataSet.GetTypedDataSetSchema(schemas)
        Dim tableType = DataRiceMarketDataSet.DRiceDataTable.GetTypedTableSchema(schemas)
        Assert.Equal(1, schemas.Schemas("http://tempuri.org/DataRiceMarketDataSet.xsd").Count)
        ' The second attribute of the table's schema type has the table class name as its fixed
        ' value.
        Assert.Equal("DRiceDataTable", CType(tableType.Attributes(1), XmlSchemaAttribute).FixedValue)
    End Sub

    Private Shared Function ThroughFormatter(Of T)(ByVal value As T) As T
        Dim formatter As New BinaryFormatter()
        Dim stream As New MemoryStream()
        formatter.Serialize(stream, value)
        ' The stream is rewound so Deserialize starts at the first byte Serialize wrote.
        stream.Position = 0
        Return CType(formatter.Deserialize(stream), T)
    End Function

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub PassesThroughAFormatter(ByVal mode As SchemaSerializationMode)
        Dim ds = Filled()
        ds.SchemaSerializationMode = mode
        AssertRice(ThroughFormatter(ds).DRice)
        ' The table is also serialized on its own, apart from its data set.
        AssertRice(ThroughFormatter(ds.DRice))
    End Sub

    <Fact>
    Public Sub CopiesTheDataSet()
        Dim ds = Filled()
        Dim clone = CType(ds.Clone(), DataRiceMarketDataSet)
        ' Clone copies the structure only, giving a separate, empty table, while Copy also brings
        ' the rows.
        Assert.Equal(0, clone.DRice.Count)
        Assert.NotSame(ds.DRice, clone.DRice)
        Dim copy = CType(ds.Copy(), DataRiceMarketDataSet)
        AssertRice(copy.DRice)
        copy.Tables.Remove("DRice")
        ' Once the table is removed from the collection, the DRice property returns Nothing.
        Assert.Null(copy.DRice)
    End Sub
End Class
