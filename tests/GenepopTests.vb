Imports prisanix
Imports Xunit

''' <summary>
''' Tests of GENEPOP reading: names, allele recoding, missing data, a second read on the same
''' object, and the text tables.
''' </summary>
Public Class GenepopTests

    <Fact>
    Public Sub ReadsGenepopFileWithNamesTrimmedAndAllelesRecoded()
        Dim g As New CGENEPOPGenotypes
        Assert.True(g.ReadGENEPOPFile(TwoSampleGenepop()))
        Assert.Equal(New String() {"L1", "L2", "L3"}, g.LocusIDs)
        Assert.Equal(New String() {"North", "s1"}, g.PopIDs)
        ' Population names come from the file ("North", "s1"), and North has 3 individuals.
        Assert.Equal(New Integer() {3, 2}, g.NIndsPerPop)
        Assert.Equal("Ind-0", g.IndIDs(0, 0))
        Assert.Equal(New Integer() {3, 3, 2}, g.NAlleles)
        Assert.Equal(105, g.AlleleIDs(1, 2))
        ' A missing allele is stored as -1. North's unscored individual at L3 leaves that locus
        ' with 2 × 2 = 4 genes.
        Assert.Equal(-1, g.Genotypes(0, 0, 2, 0))
        Assert.Equal(4, g.SampleSizes(0, 2))
        Assert.Equal(3, g.AlleleCounts(0, 0, 0))
        Assert.Equal(0.75, g.AlleleFrequencies(1, 1, 2))
        ' Missing genotypes print as "???/???".
        Assert.Contains("???/???", g.GenotypesToString())
    End Sub

    <Fact>
    Public Sub ReadsLocusNamesOnePerLine()
        ' Locus names given one per line are read. The population takes the name of its first
        ' individual, "a1", and four-digit genotypes hold two two-digit alleles.
        Dim path = WriteTemp("Title", "Loc1", "Loc2", "POP", "a1, 0101 0202", "a2, 0102 0203")
        Dim g As New CGENEPOPGenotypes
        Assert.True(g.ReadGENEPOPFile(path))
        Assert.Equal(New String() {"Loc1", "Loc2"}, g.LocusIDs)
        Assert.Equal("a1", g.PopIDs(0))
        Assert.Equal(New Integer() {2, 2}, g.NAlleles)
    End Sub

    <Fact>
    Public Sub ASecondReadStartsAfreshAndAnUnscoredLocusGivesNoAllele()
        Dim g As New CGENEPOPGenotypes
        Assert.True(g.ReadGENEPOPFile(TwoSampleGenepop()))
        g.GenotypesToString()
        g.AlleleCountsToString()
        Assert.Equal(3, g.LocusIDsPadded.Length)
        ' The second read replaces the first file's sizes and names. Loc2 is scored "0000"
        ' throughout, so it has no allele and a random draw at it gives -1.
        Assert.True(g.ReadGENEPOPFile(WriteTemp("Title", "Loc1", "Loc2", "POP", "a1, 0101 0000", "a2, 0102 0000")))
        Assert.Equal(New Integer() {1, 2, 2}, {g.NPops, g.MaxNIndsPerPop, g.MaxNAlleles})
        Assert.Equal(New String() {"Loc1", "Loc2"}, g.LocusIDsPadded)
        ' The genotype table starts with the population name and then one line per individual.
        Assert.StartsWith("a1" & vbCrLf & "a1" & vbTab, g.GenotypesToString())
        Assert.Contains("Loc1", g.AlleleCountsToString())
        Assert.Equal(-1, g.RandomlySelectedAllele(0, 1))
    End Sub

    <Fact>
    Public Sub MultiSampleTextTables()
        Dim s As New CGenotypesInSamples
        Assert.True(s.ReadGENEPOPFile(TwoSampleGenepop()))
        ' The tables align tab-separated, padded columns. Missing counts show "-" where there are
        ' none.
        Assert.Contains("L2   " & vbTab & "(3)" & vbTab & "101  103  105", s.AlleleListToString())
        Assert.Contains("North" & vbTab & "3    " & vbTab & "3    " & vbTab & "3    " & vbTab & "2", s.SampleSizesToString())
        Assert.Contains("North" & vbTab & "-    " & vbTab & "-    " & vbTab & "1", s.MissingDataCountsToString())
        Assert.Contains("s1         0.00  0.25  0.75", s.AlleleFrequenciesToString())
        Assert.Contains("Ind-1", s.GenotypesToString())
        Assert.Contains("105", s.AlleleCountsToString())
    End Sub
End Class
