Imports prisanix
Imports Xunit

Public Class OneSampleTests

    Private Function OneSample() As CGenotypesInSample
        Dim one As New CGenotypesInSample
        Assert.True(one.ReadGENEPOPFile(WriteTemp("t", "A, B", "POP",
            "i1, 0102 0101", "i2, 0202 0000", "i3, 0101 0102", "i4, 0102 0202")))
        Return one
    End Function

    <Fact>
    Public Sub OneSampleGenotypeStatistics()
        Dim one = OneSample()
        ' Locus A has heterozygotes i1 and i4 among four individuals, so 2/4 = 0.5. At locus B, i2
        ' is missing and only i3 of the remaining three is heterozygous, giving 1/3.
        Assert.Equal(New Double() {0.5, 1 / 3}, one.Hobs())
        ' Each individual's value is its share of heterozygous scored loci. i1 is 1/2 and i2 is 0,
        ' because its only scored locus is homozygous. i3 and i4 each have one heterozygous locus
        ' out of two.
        Assert.Equal(New Single() {0.5, 0, 0.5, 0.5}, one.Hobs_Inds())
        ' At locus A the alleles are 4 copies of 01 and 4 of 02, so the plain estimate is 1 - 0.5²
        ' - 0.5² = 0.5. The test expects it scaled by n/(n-1) = 8/7.
        Assert.Equal(0.5 * 8 / 7, one.Hexp()(0), 6)
        Assert.Equal((0.5 + 1 / 3) / 2, one.AvgHobs(), 6)
        ' At locus B, 3 copies each of 01 and 02 among 6 scored copies give 0.5 * 6/5 = 0.6,
        ' averaged with locus A's 0.5 * 8/7.
        Assert.Equal((0.5 * 8 / 7 + 0.6) / 2, one.AvgHexp(), 6)
        ' Allele indices follow first appearance, so 01 is 0 and 02 is 1 at locus A. Only i1 and
        ' i4 carry the 0/1 genotype there.
        Assert.Equal(2, one.GenotypeCounts(0, 0, 1))
        ' The missing genotype of i2 at locus B is tallied as its own "?/?" class.
        Assert.Contains("?/?" & vbTab & "1", one.GenotypeCountsToString())
        ' The expected value equals 2pq for p = q = 0.5 at locus A.
        Assert.Equal(0.5, one.HWProbability(0, 0, 1), 6)
        ' Sample sizes count scored allele copies, not individuals: 4 × 2 at A, 3 × 2 at B.
        Assert.Equal(New Integer() {8, 6}, one.SampleSizes)
        ' Missing alleles print as ???, and scored ones print by their allele ID, here 2/2.
        Assert.Contains("i2" & vbTab & "  2/2  " & vbTab & "???/???", one.GenotypesToString())
        Assert.Contains("B" & vbTab & "6", one.SampleSizesToString())
        Assert.Contains("0.5000", one.AlleleFrequenciesToString())
        Assert.Contains("A" & vbTab & "2", one.NAllelesToString())
        ' Writing into the copy must leave the original array unchanged.
        Dim copy = one.GenotypesCopy()
        copy(0, 0, 0) = 1
        Assert.Equal(0, one.Genotypes(0, 0, 0))
        ' Locus B, allele 0 (ID 1) has 3 of 6 copies.
        Assert.Equal(0.5, one.AlleleFrequenciesCopy()(1, 0))
    End Sub

    <Fact>
    Public Sub ASimulationOrReadReplacesTheOldData()
        Dim one = OneSample()
        Assert.Equal(0.5, one.AlleleFrequencies(0, 0))
        ' The simulated data drops the file's loci entirely. Three loci appear afterwards, and
        ' allele IDs at locus index 2 run up to 3.
        one.SimulateGenotypes_Families(2, 4, 3, 3)
        Assert.Equal(3, one.AlleleFrequencies.GetLength(0))
        Assert.Contains("Locus3", one.HexpToString())
        Assert.Equal(3, one.AlleleIDs(2, 2))
        ' In the new file, allele 03 has 3 of the 4 copies at locus X. Allele 05 is the second to
        ' appear, so it takes index 1 and keeps ID 5.
        Assert.True(one.ReadGENEPOPFile(WriteTemp("t", "X", "POP", "i1, 0303", "i2, 0305")))
        Assert.Equal(0.75, one.AlleleFrequencies(0, 0))
        Assert.Equal(5, one.AlleleIDs(0, 1))
    End Sub

    <Fact>
    Public Sub CountAllelesSkipsMissingAlleles()
        Dim one = OneSample()
        ' The 0000 genotype of i2 adds no allele, so locus B still counts only 01 and 02.
        one.CountAlleles()
        Assert.Equal(New Integer() {2, 2}, one.NAlleles)
    End Sub

    <Fact>
    Public Sub ConvertGenotypesRenumbersInOrderOfFirstAppearance()
        Dim one = OneSample()
        ' Genotypes are indexed (individual, locus, copy). Locus 1 is all -1, the missing code,
        ' and locus 0 holds raw values 6,2 / 6,4 / 2,2 / 4,6.
        Dim g(3, 1, 1) As Integer
        Dim values = {6, 2, 6, 4, 2, 2, 4, 6}
        For i = 0 To 3
            g(i, 0, 0) = values(2 * i) : g(i, 0, 1) = values(2 * i + 1)
            g(i, 1, 0) = -1 : g(i, 1, 1) = -1
        Next
        one.Genotypes = g
        ' Renumbering by first appearance maps 6→0, 2→1 and 4→2. Index 2 keeps the raw value 4 as
        ' its allele ID.
        one.ConvertGenotypesToAlleleNumbers()
        Assert.Equal(New Integer() {0, 1, 0, 2}, {one.Genotypes(0, 0, 0), one.Genotypes(0, 0, 1), one.Genotypes(1, 0, 0), one.Genotypes(1, 0, 1)})
        Assert.Equal(3, one.NAlleles(0))
        Assert.Equal(4, one.AlleleIDs(0, 2))
    End Sub

    <Fact>
    Public Sub GenepopTextReadsBackAndClearingEmptiesTheData()
        Dim one = OneSample()
        Dim back As New CGENEPOPGenotypes
        ' The text is split back into lines so that the round trip goes through a real file. Locus
        ' B, allele 0 keeps its 3 copies.
        Assert.True(back.ReadGENEPOPFile(WriteTemp(one.GENEPOPFileToString().Split(New String() {vbNewLine}, StringSplitOptions.None))))
        Assert.Equal(4, back.NIndsPerPop(0))
        Assert.Equal(3, back.AlleleCounts(0, 1, 0))
        ' ClearGenotypes only drops the genotype array, while ClearData also resets the locus
        ' count.
        one.ClearGenotypes()
        Assert.Null(one.Genotypes)
        one.ClearData()
        Assert.Equal(0, one.NLoci)
    End Sub

    <Fact>
    Public Sub SimulatedFamiliesInheritOneAlleleFromEachParent()
        Dim s As New CGenotypesInSample
        s.SimulateGenotypes_Families(3, 4, 2, 3)
        ' Three families of four give 12 individuals.
        Assert.Equal(12, s.NInds)
        Assert.Equal("1.1", s.SampleIDs(2))
        ' In each family the first two members act as parents. Copy 0 of every later member must
        ' come from the first parent and copy 1 from the second, at every locus.
        For f = 0 To 2
            For c = 2 To 3
                For l = 0 To 1
                    Dim i = f * 4 + c
                    Assert.Contains(s.Genotypes(i, l, 0), {s.Genotypes(f * 4, l, 0), s.Genotypes(f * 4, l, 1)})
                    Assert.Contains(s.Genotypes(i, l, 1), {s.Genotypes(f * 4 + 1, l, 0), s.Genotypes(f * 4 + 1, l, 1)})
                Next
            Next
        Next
        Dim rug As New CGenotypesInSample
        ' Allele values here stay within 0..3, the last argument being 4.
        rug.SimulateGenotypes_RUG(3, 2, 10, 2, 4)
        Assert.Equal(10, rug.NInds)
        Assert.InRange(rug.Genotypes(9, 1, 1), 0, 3)
        Dim mono As New CGenotypesInSample
        mono.SimulateGenotypes_MonogamousPoissonFamilies(15, 2, 3)
        Assert.Equal(15, mono.NInds)
        Assert.StartsWith("Family", mono.SampleIDs(14))
        Dim bs As New CGenotypesInSample
        bs.SimulateGenotypesFromBrokenStickFrequencies(20, 3, 4)
        Assert.Equal(3, bs.NLoci)
        ' Sample size is in allele copies: 20 individuals give 40 at each locus.
        Assert.Equal(40, bs.SampleSizes(2))
    End Sub

    <Fact>
    Public Sub ReportsWorkAsTheFirstCallAfterASimulation()
        Dim a As New CGenotypesInSample
        a.SimulateGenotypes_Families(2, 4, 2, 3)
        ' No statistic is requested before these reports, so each must build its own inputs from
        ' the freshly simulated genotypes.
        Assert.Contains("Locus1", a.HexpToString())
        Dim b As New CGenotypesInSample
        b.SimulateGenotypes_RUG(2, 2, 8, 2, 3)
        Assert.Contains("Locus2", b.AlleleFrequenciesToString())
        Dim c As New CGenotypesInSample
        c.SimulateGenotypes_Families(2, 4, 2, 3)
        Assert.Equal(1, c.MaxLAlleleIDs)
    End Sub

    <Fact>
    Public Sub SimulationsFromAlleleFrequenciesFillSampleSizesAndAlleleIDs()
        Dim s As New CGenotypesInSample_SimulateFromAlleleFreqs
        s.SimulateGenotypes_EquiFrequentAlleles(10, 2, 3)
        ' Ten individuals give 20 copies per locus. Allele IDs are strings of the form "A" plus
        ' the allele number.
        Assert.Equal(New Integer() {20, 20}, s.SampleSizes)
        Assert.Equal("A3", s.AlleleIDs(1, 2))
        ' This call replaces the previous loci. Each locus's allele frequencies must still sum to
        ' 1 within six places.
        s.SimulateGenotypes(3, 25, 4)
        Assert.Equal(New Integer() {50, 50, 50}, s.SampleSizes)
        For l = 0 To 2
            Dim sum As Double = 0
            For a = 0 To s.NAlleles(l) - 1
                Assert.StartsWith("A", s.AlleleIDs(l, a))
                sum += s.AlleleFrequencies(l, a)
            Next
            Assert.Equal(1.0, sum, 6)
        Next
    End Sub
End Class
