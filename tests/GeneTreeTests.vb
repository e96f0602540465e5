Imports prisanix
Imports Xunit

''' <summary>
''' Tests of gene trees: coalescent construction, mutation models, distances, Newick text and
''' renumbering of tip alleles.
''' </summary>
Public Class GeneTreeTests

    Private Function MigrationTree() As CGeneTree
        Dim h As New CMigrationHistory
        ' Two demes of 6 genes give 12 tips and 2 × 12 − 1 = 23 nodes.
        h.MakeMigEvoHist_IslandModel(1, 6, 2, 100, 0.01, 0.001, "IAM")
        Dim t As New CGeneTree
        Assert.True(t.NewCoalescentTree_Migration(h))
        Return t
    End Function

    ''' <summary>Tips 0 and 1 meet at node 3 (time 2), which meets tip 2 at the root (time 5).</summary>
    Private Function SmallTree() As CGeneTree
        Dim t As New CGeneTree
        ' Builds a tree by hand. Ancestor -1 marks the root, node 4.
        t.Dimension(5)
        t.NNodes = 5
        t.Times = New Double() {0, 0, 0, 2, 5}
        t.Ancestors = New Integer() {3, 3, 4, 4, -1}
        t.GeneticIDs = New Integer() {7, 7, 9, 7, 9}
        Return t
    End Function

    <Fact>
    Public Sub BuildsMutatesAndDescribesCoalescentTrees()
        Dim t = MigrationTree()
        Assert.Equal(23, t.NNodes)
        Assert.Equal(12, t.NTips())
        For i = 0 To 11
            Assert.Equal(0.0, t.Times(i))
        Next
        t.MutateIAM(0.01)
        ' RenumberTreeTips returns the number of distinct alleles at the tips, the same value
        ' NAllelesAtTreeTips gives.
        Dim n = t.RenumberTreeTips()
        Assert.Equal(t.NAllelesAtTreeTips(), n)
        Assert.StartsWith("(", t.NewickString())
        Dim d = t.DistanceMatrixTree()
        Assert.Equal(0.0, d(3, 3))
        ' Tips sit at time 0, so the distance between two tips is twice the time of their most
        ' recent common ancestor.
        Assert.Equal(2 * t.Times(t.MostRecentCommonAncestor(0, 5)), d(0, 5))
        Assert.Equal(d(5, 0), d(0, 5))

        Dim k = MigrationTree()
        k.MutateK_IAM(3)
        Assert.Equal(3, k.NAllelesAtTreeTips())

        Dim iso As New CIsolationHistory
        ' These arguments give 8 tips and 15 nodes, and the root is no younger than the split time
        ' 40.
        iso.MakeIsoHist_PerfectBifurcatingTree(2, 100, 1, 4, "IAM", 0.01, 40)
        Dim it As New CGeneTree
        Assert.True(it.NewCoalescentTree_Isolation(iso))
        Assert.Equal(15, it.NNodes)
        Assert.True(it.Times(it.NNodes - 1) >= 40)
    End Sub

    <Fact>
    Public Sub SmallTreeAncestorsDistancesAndNewick()
        Dim t = SmallTree()
        Assert.Equal(3, t.MostRecentCommonAncestor(0, 1))
        Assert.Equal(4, t.MostRecentCommonAncestor(1, 2))
        ' Tips 0 and 1 meet at time 2, giving a distance of 4. Both reach tip 2 at time 5, giving
        ' 10.
        Assert.Equal(New Double(,) {{0, 4, 10}, {4, 0, 10}, {10, 10, 0}}, t.DistanceMatrixTree())
        ' Each branch length is the parent's time minus the child's: node 3 hangs 5 − 2 = 3 below
        ' the root.
        Assert.Equal("(2:5.0000,(0:2.0000,1:2.0000):3.0000)", t.NewickString())
        Assert.Equal(2, t.NAllelesAtTreeTips())
        Assert.Equal(2, t.RenumberTreeTips())
        ' IDs are renumbered in order of first appearance, 7 to 0 and 9 to 1, and internal nodes
        ' take the same mapping.
        Assert.Equal(New Integer() {0, 0, 1, 0, 1}, t.GeneticIDs)
    End Sub

    <Fact>
    Public Sub RenumberingCountsOnlyTipAlleles()
        Dim t = SmallTree()
        ' The root carries 9, but all three tips carry 7, so only one tip allele is counted.
        t.GeneticIDs = New Integer() {7, 7, 7, 7, 9}
        Assert.Equal(1, t.RenumberTreeTips())
    End Sub

    <Fact>
    Public Sub InfiniteAllelesKeepsIDsBelowTheNodeCount()
        Dim t = MigrationTree()
        ' At this rate every node gets its own ID, and every ID stays below NNodes.
        t.MutateIAM(1000000.0)
        Assert.Equal(t.NNodes, t.GeneticIDs.Distinct().Count())
        Assert.True(t.GeneticIDs.Max() < t.NNodes)
        Assert.Equal(t.NTips(), t.RenumberTreeTips())
    End Sub

    <Fact>
    Public Sub StepwiseMutationStartsAtTheRoot()
        Dim t = MigrationTree()
        t.MutateSSM(0.05)
        ' Under SSM the root starts at 1000, and at this rate no node falls to 900 or below.
        Assert.Equal(1000, t.GeneticIDs(t.NNodes - 1))
        Assert.True(t.GeneticIDs.All(Function(id) id > 900))
        Dim tipAlleles = t.GeneticIDs.Take(t.NTips()).Distinct().Count()
        Assert.Equal(tipAlleles, t.RenumberTreeTips())
    End Sub

    <Fact>
    Public Sub RandomizingIDsStaysWithinEachSample()
        For run = 1 To 20
            Dim t As New CGeneTree
            t.Dimension(11)
            t.NNodes = 11
            ' Tips 0 to 5 form two samples of 3, and nodes 6 to 10 are internal with ID 99.
            t.GeneticIDs = New Integer() {0, 1, 2, 10, 11, 12, 99, 99, 99, 99, 99}
            ' Shuffling only moves IDs within each sample's block of tips, so internal nodes keep
            ' 99.
            t.RandomizeGeneticIDs(New Integer() {3, 3})
            Assert.Equal(New Integer() {0, 1, 2}, t.GeneticIDs.Take(3).OrderBy(Function(x) x))
            Assert.Equal(New Integer() {10, 11, 12}, t.GeneticIDs.Skip(3).Take(3).OrderBy(Function(x) x))
            Assert.Equal(99, t.GeneticIDs(6))
            t.GeneticIDs = New Integer() {0, 1, 2, 10, 11, 12, 99, 99, 99, 99, 99}
            ' With sizes {4, 2}, ID 10 falls in the first block and is shuffled with 0, 1 and 2.
            t.RandomizeGeneticIDs(New Integer() {4, 2})
            Assert.Equal(New Integer() {0, 1, 2, 10}, t.GeneticIDs.Take(4).OrderBy(Function(x) x))
            Assert.Equal(New Integer() {11, 12}, t.GeneticIDs.Skip(4).Take(2).OrderBy(Function(x) x))
        Next
    End Sub
End Class
