''' <summary>
''' Fills a typed data set with a four-node tree, looks up node 3 and its parent, removes node 4,
''' saves the set as XML to the first argument's path, then reloads it and prints each row.
''' </summary>
Module Program

    ' Usage: Example.exe FILE.xml -- builds a small tree, saves it to FILE.xml and reads it back.
    Sub Main(args As String())
        Dim ds As New testDataSet()
        ds.tree.AddtreeRow("1", "root", Nothing)
        ds.tree.AddtreeRow("2", "docs", "1")
        ds.tree.AddtreeRow("3", "src", "1")
        ds.tree.AddtreeRow("4", "old", "2")

        Dim found As testDataSet.treeRow = ds.tree.FindBynode("3")
        Console.WriteLine("found {0} '{1}' under '{2}'", found.node, found.node_name, ds.tree.FindBynode(found.node_parent).node_name)

        ds.tree.RemovetreeRow(ds.tree.FindBynode("4"))
        ds.WriteXml(args(0))

        Dim loaded As New testDataSet()
        loaded.ReadXml(args(0))
        For Each row As testDataSet.treeRow In loaded.tree
            ' The null check must come before reading node_parent, because reading a null parent
            ' throws StrongTypingException.
            Console.WriteLine("{0} '{1}' parent {2}", row.node, row.node_name, If(row.Isnode_parentNull(), "(none)", row.node_parent))
        Next
    End Sub
End Module
