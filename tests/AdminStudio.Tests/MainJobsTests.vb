''' <summary>
''' Rules of the main window's jobs that live outside its WPF classes: the project tree of the
''' group and user details (fmsNode, shown by ucProjects). The SQL of the jobs is in DatabaseTests.
''' </summary>
Public Class MainJobsTests

    Private Shared Function Node(id As Integer, parentId As Integer, assigned As Object) As fmsNode
        Dim t = TestDataSource.Table("ID,ParentId,ClassId,Name,idz", New Object() {id, parentId, 2, "Liegenschaft " & id, assigned})
        Return New fmsNode(t.Rows(0), "7")
    End Function

    <Fact>
    Public Sub TickingAProjectWithItsChildrenReportsOnlyTheNodesThatChange()
        Dim root = Node(1, 0, DBNull.Value)
        Dim child = Node(2, 1, 2)
        root.Children.Add(child)
        Dim changed As New List(Of fmsNode)
        Dim handler As fmsNode.CheckedChangedEventHandler = Sub(sender, e) changed.Add(DirectCast(sender, fmsNode))
        AddHandler fmsNode.CheckedChanged, handler
        Try
            root.CheckAllChildren(True)
            Assert.Equal({root}, changed)
            root.CheckAllChildren(False)
            Assert.Equal({root, root, child}, changed)
        Finally
            RemoveHandler fmsNode.CheckedChanged, handler
        End Try
        Assert.Equal("Liegenschaft 1", root.Bezeichnung)
        Assert.Equal("7", child.GId)
    End Sub
End Class
