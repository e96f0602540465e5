Imports prisanix
Imports Xunit

''' <summary>
''' Tests of the multi-sample allele-count class: statistics, text tables, adding, removing and
''' sorting alleles, SPAM baselines and allelic richness.
''' </summary>
Public Class AlleleCountsTests

    ''' <summary>
    ''' Loads the shared two-sample GENEPOP file through OpenGENEPOPFile and fails the test if it
    ''' cannot be read.
    ''' </summary>
    Private Function FromGenepop() As AlleleCountsInSamples
        Dim a As New AlleleCountsInSamples
        Assert.True(a.OpenGENEPOPFile(TwoSampleGenepop()))
        Return a
    End Function

    ''' <summary>One population, locus L1 with an allele column counted nowhere.</summary>
    Private Function OneBaseline() As String
        ' Allele column 2 of L1 has count 0, so that allele is listed but counted nowhere.
        Return WriteTemp("# North", "L1 3 0 2", "L2 1 1 4")
    End Function

    <Fact>
    Public Sub StatisticsAndTablesFromAGenepopFile()
        Dim a = FromGenepop()
        ' Expected heterozygosity for sample 0 at locus 0 is 0.6, and the global value is 3.2/6.
        Assert.Equal(0.6, a.Hexp()(0, 0), 6)
        Dim h = a.HexpGlobal()
        Assert.Equal(3.2 / 6, h, 6)
        Dim ds = a.Ds()
        ' The Ds matrix is symmetric.
        Assert.Equal(ds(0, 1), ds(1, 0))
        ' Unbiased homozygosities (n sum p^2 - 1) / (n - 1): 0.4, 0.4 and 0.5 in North, 0.5 in s1.
        Assert.Equal(-Math.Log(0.625 / 3 / Math.Sqrt(1.3 / 3 * 0.5)), ds(0, 1), 6)
        ' Ds_Dornelor equals Ds divided by h/(1 - h), where h is the global expected
        ' heterozygosity.
        Assert.Equal(ds(0, 1) / (h / (1 - h)), a.Ds_Dornelor()(0, 1), 6)
        Dim theta = a.ThetaWC()
        Assert.InRange(theta, 0.0, 1.0)
        ' With only two samples, the pairwise theta for the pair equals the global ThetaWC.
        Assert.Equal(theta, a.ThetaWCPairwise()(0, 1), 6)
        Assert.Contains("North         3     3     0", a.AlleleCountsToString())
        Assert.Contains("     4", a.SampleSizesToString())
        Assert.Equal(4, a.SampleSizeMinimum(True))
        Assert.False(a.DataMissing(0, 2))
        Assert.Equal(3, a.AlleleCountsGlobal(0, 0))
        ' Across 50 random draws, RandomlySelectAllele(1, 0) never returns 0.
        For i = 1 To 50
            Assert.NotEqual(0, a.RandomlySelectAllele(1, 0))
        Next
        ' When 5 genes are drawn from counts that total 5, the counts come back unchanged.
        Assert.Equal(New Integer() {2, 3}, a.SampleWithoutReplacement(5, New Integer() {2, 3}))
        ' At locus 0, ID "2" maps to column 1. An unknown ID with the flag False gives -1.
        Assert.Equal(1, a.AlleleNumber(0, "2"))
        Assert.Equal(-1, a.AlleleNumber(0, "9", False))
    End Sub

    <Fact>
    Public Sub AddingAllelesUpdatesFrequenciesAndWidensTheArrays()
        Dim a = FromGenepop()
        ' Adding ID "107" at locus 1 widens it to 4 alleles. The new column shows in the table
        ' with frequency 0 until a gene carries it.
        a.AddAlleleID(1, "107")
        Assert.Equal(4, a.NAlleles(1))
        Assert.Contains("107", a.AlleleCountsToString())
        Assert.Equal(2, a.NumberAllelesInSamples()(0, 1))
        Assert.Equal(0.0, a.AlleleFrequencies(0, 0, 2))
        ' Allele "3" already exists in column 2 of locus 0 with count 0 in sample 0. Adding one
        ' gene raises sample 0 from 6 genes to 7, so its frequency becomes 1/7.
        a.AddAllele(0, 0, "3")
        Assert.Equal(1 / 7, a.AlleleFrequencies(0, 0, 2), 6)
        a.AddAllele(1, 0, "4")
        ' MaxNAlleles follows the widened locus 1, giving 4.
        Assert.Equal(4, a.MaxNAlleles)
        Assert.InRange(a.ThetaWC(), 0.0, 1.0)
    End Sub

    <Fact>
    Public Sub RemovingEmptyAllelesLeavesNoStaleCounts()
        Dim a As New AlleleCountsInSamples
        Assert.True(a.OpenSPAMBaseline(WriteTemp("# North", "L1 3 0 2", "L2 1 1 1", "# South", "L1 1 0 4", "L2 1 2 1")))
        Dim before = a.ThetaWC()
        Assert.Contains("     1     2     3", a.AlleleCountsToString())
        ' Allele 2 of L1 has count 0 in both populations, so its column is dropped. An empty
        ' column adds nothing to theta, so ThetaWC is unchanged to 9 places.
        a.RemoveAllelesWithZeroCount()
        Assert.Equal(2, a.NAlleles(0))
        Assert.Contains("     1     3" & vbCrLf, a.AlleleCountsToString())
        Assert.Equal(before, a.ThetaWC(), 9)
        ' After the removal, the new ID "77" takes column 2 with count 1. This shows the dropped
        ' column left no count behind.
        a.AddAllele(0, 0, "77")
        Assert.Equal(1, a.AlleleCounts(0, 0, 2))
    End Sub

    <Fact>
    Public Sub SortingAllelesMovesTheirCounts()
        Dim a = FromGenepop()
        ' "99" is appended after 105, so it is out of order until SortAlleleIDs runs.
        a.AddAllele(1, 1, "99")
        Assert.Contains("   105    99", a.AlleleCountsToString())
        a.SortAlleleIDs()
        Assert.Contains("    99   101   103   105", a.AlleleCountsToString())
        Assert.Equal(New Integer() {99, 101, 103, 105}, {a.AlleleIDs(1, 0), a.AlleleIDs(1, 1), a.AlleleIDs(1, 2), a.AlleleIDs(1, 3)})
        ' Sorting moves the counts with their IDs: sample 1's single "99" gene moves to column 0,
        ' and sample 0's count of 3 moves from column 0 to column 1.
        Assert.Equal(1, a.AlleleCounts(1, 1, 0))
        Assert.Equal(3, a.AlleleCounts(0, 1, 1))
    End Sub

    <Fact>
    Public Sub SpamBaselineKeepsItsLastLine()
        Dim a = FromGenepop()
        Assert.False(a.DataMissing(0, 2))
        ' Opening a baseline replaces the GENEPOP data: one population, two loci, and allele IDs 1
        ' to 3 at each locus.
        Assert.True(a.OpenSPAMBaseline(OneBaseline()))
        Assert.Equal(New Integer(,) {{1, 2, 3}, {1, 2, 3}}, a.AlleleIDs)
        Assert.Equal(New Boolean(,) {{False, False}}, a.DataMissing)
        Assert.Equal(New String() {"L1", "L2"}, a.LocusIDs)
        Assert.Equal(New String() {"North"}, a.PopIDs)
        ' The last line, L2 "1 1 4", is read: its sample size is 1 + 1 + 4 = 6 and the count in
        ' column 2 is 4.
        Assert.Equal(6, a.SampleSizes(0, 1))
        Assert.Equal(4, a.AlleleCounts(0, 1, 2))
    End Sub

    <Fact>
    Public Sub AllelicRichness()
        Dim a As New AlleleCountsInSamples
        ' Sample A has two alleles of 2 copies each in 4 genes. Sample B has two alleles of 3
        ' copies each in 6 genes.
        Assert.True(a.OpenSPAMBaseline(WriteTemp("# A", "L1 2 2 0 0", "# B", "L1 0 0 3 3")))
        Dim na(,) As Double, nu(,) As Double
        ' For a 2-copy allele among 4 genes, two draws miss it in C(2,2)/C(4,2) = 1/6 of cases.
        ' The expected richness of A is therefore 2 × 5/6.
        a.AllelicRichnessSamples_Analytical(2, na, nu, False)
        ' Each allele of A is missed by two draws from four genes with chance 1/6.
        Assert.Equal(2 * 5 / 6, na(0, 0), 6)
        Assert.Equal(na(0, 0), nu(0, 0), 6)
        Dim sim(,) As Double, simU(,) As Double
        a.AllelicRichnessSamples_Simulate(2, sim, simU)
        ' The simulated richness must land within 0.1 of the analytical value.
        Assert.InRange(sim(0, 0), na(0, 0) - 0.1, na(0, 0) + 0.1)
        Assert.Equal(New Integer(,) {{2}, {2}}, a.NumberAllelesInSamples())
        ' Five genes are more than A's 4. With the flag True the result falls back to the observed
        ' 2 alleles; with False the call throws.
        a.AllelicRichnessSamples_Analytical(5, na, nu, True)
        Assert.Equal(2.0, na(0, 0), 6)
        Assert.Throws(Of Exception)(Sub() a.AllelicRichnessSamples_Analytical(5, na, nu, False))
    End Sub
End Class
