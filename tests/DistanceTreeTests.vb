Imports System.IO
Imports System.Text.RegularExpressions
Imports prisanix
Imports Xunit

''' <summary>
''' Tests of neighbour-joining and UPGMA trees built from distance matrices: fitted distances, text
''' reports and NEXUS output.
''' </summary>
Public Class DistanceTreeTests

    ''' <summary>Distances of the tree ((0:0.1, 1:0.2):0.1, (2:0.15, 3:0.25)), 0.8 long in all.</summary>
    Private ReadOnly Additive As Double(,) = {{0, 0.3, 0.35, 0.45}, {0.3, 0, 0.45, 0.55}, {0.35, 0.45, 0, 0.4}, {0.45, 0.55, 0.4, 0}}

    ''' <summary>
    ''' Sums every number after a colon in Newick text, which is the total branch length, parsed
    ''' with the invariant culture.
    ''' </summary>
    Private Shared Function TreeLength(tree As String) As Double
        Return Regex.Matches(tree, ":\s*([0-9.E-]+)").Cast(Of Match)().Sum(Function(m) Double.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture))
    End Function

    <Fact>
    Public Sub NeighbourJoiningStringsKeepTheTreeLength()
        ' Both neighbour-joining implementations recover the additive tree, so both give a total
        ' length of 0.8.
        Assert.Equal(0.8, TreeLength(Phylogeny.NJTreeNexusString(Additive)), 9)
        Assert.Equal(0.8, TreeLength(New CGeneTree().NJTreeNexusString(Additive)), 9)
    End Sub

    <Fact>
    Public Sub NeighbourJoiningTreeFromAMatrixFile()
        ' A lower-triangular file: a title line, then each row name followed by its distances to
        ' the earlier rows.
        Dim path = WriteTemp("Four samples", "A", "B 0.3", "C 0.35 0.45", "D 0.45 0.55 0.4")
        Dim m As New DistanceMatrix
        Assert.True(m.ReadMatrixFromTextFile(path))
        Assert.Equal(New String() {"A", "B", "C", "D"}, m.IDs)
        Assert.Equal(Additive, m.D)

        Dim t As New UnrootedTree
        Assert.True(t.ReadDistanceMatrixFromFile(path))
        Assert.Equal("Four samples", t.Title)
        t.MakeTreeNJ()
        Dim fitted = t.FittedDistances()
        ' On the tree, tips 1 and 3 are joined by 0.2 + 0.1 + 0.25 = 0.55.
        Assert.Equal(0.55, fitted(1, 3), 9)
        ' Additive distances are fitted exactly, so 100% of the variation is explained.
        Assert.Equal(1.0, t.ProportionVariationExplained(), 9)
        Assert.Contains("100.0%", t.ObsVsFittedDistances_ToString())
        Assert.Contains("D" & vbTab & "0.4500" & vbTab & "0.5500" & vbTab & "0.4000" & vbTab & "   -", t.DistanceMatrixToString())

        Dim treeFile = System.IO.Path.GetTempFileName()
        t.MakeTreeViewFile(treeFile)
        ' The file is written twice but holds one #NEXUS block, so each write replaces the file.
        t.MakeTreeViewFile(treeFile)
        Dim text = File.ReadAllText(treeFile)
        Assert.Equal(1, Regex.Matches(text, "#NEXUS").Count)
        Assert.Equal(0.8, TreeLength(text.Substring(text.IndexOf("="))), 9)
    End Sub

    <Fact>
    Public Sub UpgmaAndTheExampleData()
        Dim t As New UnrootedTree
        ' a and b are 2 apart and both are 6 from c. These distances are ultrametric, so UPGMA
        ' fits them exactly.
        t.UseDataFromArrays(New String() {"a", "b", "c"}, New Double(,) {{0, 2, 6}, {2, 0, 6}, {6, 6, 0}})
        t.MakeTreeUPGMA()
        Assert.Equal(1.0, t.ProportionVariationExplained(), 9)
        ' A tree of earlier data does not stand for new data until one is made.
        t.UseDataFromArrays(New String() {"a", "b", "c", "d"}, Additive)
        Assert.Throws(Of Exception)(Function() t.ObsVsFittedDistances_ToString())
        Dim s As New UnrootedTree
        s.ReadExampleDataSwofford()
        ' Five taxa give 5 × 4 / 2 = 10 comparisons.
        Assert.Equal(10, s.NComparisons)
        s.MakeTreeNJ()
        Assert.InRange(s.ProportionVariationExplained(), 0.9, 1.0)
    End Sub
End Class
