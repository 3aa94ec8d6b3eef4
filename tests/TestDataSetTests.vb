''' <summary>
''' Unit tests for the typed testDataSet and its tree table. Most tests start from NewTree, a
''' two-row root and child, and check keyed lookup, removal, constraint errors, null handling and
''' the typed row events. The rest copy a set or table through a file, XmlSerializer,
''' BinaryFormatter and Clone, and check that rows, schema mode and typed column properties survive
''' each copy.
''' </summary>
Public Class TestDataSetTests

    ''' <summary>
    ''' Each call returns a new set with root "1" and child "2" whose parent is "1", so tests don't
    ''' share state.
    ''' </summary>
    Private Shared Function NewTree() As testDataSet
        Dim ds As New testDataSet()
        ds.tree.AddtreeRow("1", "root", Nothing)
        ds.tree.AddtreeRow("2", "child", "1")
        Return ds
    End Function

    <Fact>
    Public Sub HoldsNodesAddedByValuesAndByRow()
        Dim ds As testDataSet = NewTree()
        Dim row As testDataSet.treeRow = ds.tree.NewtreeRow()
        row.node = "3"
        row.node_name = "leaf"
        row.node_parent = "2"
        ds.tree.AddtreeRow(row)
        Assert.Equal(3, ds.tree.Count)
        ' Rows are indexed in the order they were added, so index 1 is the child added second.
        Assert.Equal("child", ds.tree(1).node_name)
        Assert.Equal("1", ds.tree(1).node_parent)
        ' AddtreeRow(row) puts the same object into the table rather than a copy.
        Assert.Same(row, ds.tree(2))
    End Sub

    <Fact>
    Public Sub RefusesDuplicateNullAndOverlongNodes()
        Dim ds As testDataSet = NewTree()
        ' A duplicate key, a null key and a 256-character key are each refused.
        Assert.Throws(Of ConstraintException)(Sub() ds.tree.AddtreeRow("1", "again", Nothing))
        Assert.Throws(Of NoNullAllowedException)(Sub() ds.tree.AddtreeRow(Nothing, "none", Nothing))
        Assert.Throws(Of ArgumentException)(Sub() ds.tree.AddtreeRow(New String("x"c, 256), "long", Nothing))
        ' None of the three failed adds leaves a row behind.
        Assert.Equal(2, ds.tree.Count)
    End Sub

    <Fact>
    Public Sub FindsNodeByKey()
        Dim ds As testDataSet = NewTree()
        Assert.Equal("child", ds.tree.FindBynode("2").node_name)
        ' A key with no row gives Nothing rather than an exception.
        Assert.Null(ds.tree.FindBynode("9"))
    End Sub

    <Fact>
    Public Sub RemovesNode()
        Dim ds As testDataSet = NewTree()
        ds.tree.RemovetreeRow(ds.tree.FindBynode("2"))
        Assert.Equal(1, ds.tree.Count)
        Assert.Null(ds.tree.FindBynode("2"))
    End Sub

    <Fact>
    Public Sub NameAndParentAreOptional()
        Dim ds As testDataSet = NewTree()
        Dim row As testDataSet.treeRow = ds.tree.FindBynode("2")
        Assert.False(row.Isnode_parentNull())
        row.Setnode_parentNull()
        row.Setnode_nameNull()
        Assert.True(row.Isnode_parentNull())
        Assert.True(row.Isnode_nameNull())
        ' Once a column is null, its typed property throws, so callers must check Is…Null first.
        Assert.Throws(Of StrongTypingException)(Function() row.node_parent)
        Assert.Throws(Of StrongTypingException)(Function() row.node_name)
    End Sub

    <Fact>
    Public Sub RaisesTypedRowEvents()
        Dim ds As New testDataSet()
        Dim seen As New List(Of String)
        Dim lastRow As testDataSet.treeRow = Nothing
        ' Builds one handler per event name; every handler logs "name:Action" into the shared list
        ' and stores the row it was given.
        Dim log = Function(name As String) New testDataSet.treeRowChangeEventHandler(
            Sub(sender, e)
                seen.Add(name & ":" & e.Action.ToString())
                lastRow = e.Row
            End Sub)
        AddHandler ds.tree.treeRowChanging, log("Changing")
        AddHandler ds.tree.treeRowChanged, log("Changed")
        AddHandler ds.tree.treeRowDeleting, log("Deleting")
        AddHandler ds.tree.treeRowDeleted, log("Deleted")
        Dim row As testDataSet.treeRow = ds.tree.AddtreeRow("1", "root", Nothing)
        row.node_name = "renamed"
        ds.tree.RemovetreeRow(row)
        ' An add, a property set and a removal each raise a Changing/Changed or Deleting/Deleted
        ' pair, Changing and Deleting before their partners.
        Assert.Equal(New String() {"Changing:Add", "Changed:Add", "Changing:Change", "Changed:Change",
                                   "Deleting:Delete", "Deleted:Delete"}, seen.ToArray())
        ' The Deleted event still hands over the typed row that was removed.
        Assert.Same(row, lastRow)
    End Sub

    <Fact>
    Public Sub SavesAndLoadsXmlFile()
        Dim path As String = IO.Path.GetTempFileName()
        Try
            NewTree().WriteXml(path)
            Dim loaded As New testDataSet()
            loaded.ReadXml(path)
            Assert.Equal(2, loaded.tree.Count)
            Assert.Equal("1", loaded.tree.FindBynode("2").node_parent)
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

    ''' <summary>
    ''' Serializes to an in-memory string and reads it back, giving a fresh copy of any type
    ''' XmlSerializer accepts.
    ''' </summary>
    Private Shared Function XmlRoundTrip(Of T)(value As T) As T
        Dim serializer As New Xml.Serialization.XmlSerializer(GetType(T))
        Dim writer As New IO.StringWriter()
        serializer.Serialize(writer, value)
        Return CType(serializer.Deserialize(New IO.StringReader(writer.ToString())), T)
    End Function

    <Fact>
    Public Sub PassesThroughXmlSerializer()
        Dim ds As testDataSet = XmlRoundTrip(NewTree())
        Assert.Equal("root", ds.tree.FindBynode("1").node_name)
        Dim table As New testDataSet.treeDataTable()
        table.AddtreeRow("7", "alone", Nothing)
        table = XmlRoundTrip(table)
        Assert.Equal("alone", table.FindBynode("7").node_name)
        Dim schemas As New Xml.Schema.XmlSchemaSet()
        testDataSet.GetTypedDataSetSchema(schemas)
        testDataSet.GetTypedDataSetSchema(schemas)
        testDataSet.treeDataTable.GetTypedTableSchema(schemas)
        ' Two set calls and one table call leave a single schema in the set, so repeated calls add
        ' no duplicate.
        Assert.Equal(1, schemas.Count)
    End Sub

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub PassesThroughBinaryFormatter(mode As SchemaSerializationMode)
        Dim ds As testDataSet = NewTree()
        ds.SchemaSerializationMode = mode
        Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim stream As New IO.MemoryStream()
        formatter.Serialize(stream, ds)
        ' Rewinds the stream; without it Deserialize would start reading at the end of what was
        ' written.
        stream.Position = 0
        Dim copy As testDataSet = CType(formatter.Deserialize(stream), testDataSet)
        Assert.Equal(2, copy.tree.Count)
        Assert.Equal("child", copy.tree.FindBynode("2").node_name)
    End Sub

    <Fact>
    Public Sub ClonesAndDropsTheSchema()
        Dim ds As testDataSet = NewTree()
        ds.SchemaSerializationMode = SchemaSerializationMode.ExcludeSchema
        Dim copy As testDataSet = CType(ds.Clone(), testDataSet)
        ' In the cloned set, the typed column property points at the clone's own column.
        Assert.Same(copy.tree.Columns("node"), copy.tree.nodeColumn)
        Assert.Equal(SchemaSerializationMode.ExcludeSchema, copy.SchemaSerializationMode)
        Dim table As testDataSet.treeDataTable = CType(ds.tree.Clone(), testDataSet.treeDataTable)
        Assert.Same(table.Columns("node_parent"), table.node_parentColumn)
        ds.Tables.Remove(ds.tree)
        ' After its table is removed from Tables, the tree property returns Nothing.
        Assert.Null(ds.tree)
    End Sub
End Class
