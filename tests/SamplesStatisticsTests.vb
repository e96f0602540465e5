Imports prisanix
Imports Xunit

Public Class SamplesStatisticsTests

    <Fact>
    Public Sub DiversityAndDifferentiationAmongSamples()
        Dim s As New CGenotypesInSamples
        Assert.True(s.ReadGENEPOPFile(TwoSampleGenepop()))
        ' North at L1: frequencies 0.5 and 0.5 over 6 copies, 0.5 * 6 / 5.
        Assert.Equal(0.6, s.Hexp(0, 0), 6)
        Assert.Equal(0.5, s.HexpPopAvg()(1), 6)
        Assert.Equal(0.55, s.HexpLocusAvg()(0), 6)
        Assert.Equal(3.2 / 6, s.HexpGlobal(), 6)
        Assert.Contains("0.60", s.HexpToString())
        ' Nei's distance from the unbiased homozygosities (n sum p^2 - 1) / (n - 1) worked by hand.
        Dim Jx = (0.4 + 0.4 + 0.5) / 3, Jy = 0.5, Jxy = (0.125 + 0.125 + 0.375) / 3
        Assert.Equal(-Math.Log(Jxy / Math.Sqrt(Jx * Jy)), s.Ds()(0, 1), 6)
        ' The pairwise matrix is symmetric, and with only two samples its off-diagonal value
        ' equals the overall estimate.
        Dim theta = s.ThetaWCPairwise()
        Assert.Equal(theta(0, 1), theta(1, 0))
        Assert.Equal(s.ThetaWC(), theta(0, 1), 6)
        Assert.Contains(theta(0, 1).ToString("0.0000"), s.ThetaWCPairwiseToString())
        Dim ru = s.ThetaWCPairwise_RandomUnion()
        Assert.InRange(ru(0, 1), 0.0, 1.0)
        ' The table formats each value with the given pattern, so North at L1 prints as 0.600.
        Assert.Contains("0.600", s.PopLocusTableToString(s.Hexp, False, "0.000", vbTab))
    End Sub

    <Fact>
    Public Sub ANewReadOrSimulationReplacesTheCachedStatistics()
        Dim s As New CGenotypesInSamples
        Assert.True(s.ReadGENEPOPFile(TwoSampleGenepop()))
        Assert.Equal(0.6, s.Hexp(0, 0), 6)
        ' The second read must discard the cached Hexp. Its first sample is monomorphic 01, so its
        ' value is exactly 0.
        Assert.True(s.ReadGENEPOPFile(WriteTemp("t", "A", "POP", "a, 0101", "b, 0101", "POP", "c, 0102", "d, 0202")))
        Assert.Equal(0.0, s.Hexp(0, 0))
        Dim h As New CMigrationHistory
        h.MakeMigEvoHist_IslandModel(4, 6, 3, 100, 0.1, 0.001, "IAM")
        Assert.True(s.SimulateCoalescentData_Migration(h))
        ' After the coalescent simulation the Hexp array takes the simulated shape, 3 by 4, rather
        ' than the file's.
        Assert.Equal(New Integer() {3, 4}, {s.Hexp.GetLength(0), s.Hexp.GetLength(1)})
    End Sub

    <Fact>
    Public Sub ThetaIsOneForFixedDifferencesAndClampedAtZeroForIdenticalSamples()
        Dim s As New CGenotypesInSamples
        ' The first two samples are fixed for different alleles, which forces θ to 1. Two
        ' identical samples give a non-positive estimate, expected as exactly 0.
        Assert.True(s.ReadGENEPOPFile(WriteTemp("t", "A", "POP", "a, 0101", "b, 0101", "c, 0101",
                                                "POP", "d, 0202", "e, 0202", "f, 0202",
                                                "POP", "g, 0102", "h, 0102", "i, 0102")))
        Dim theta = s.ThetaWCPairwise()
        Assert.Equal(1.0, theta(0, 1), 6)
        Dim same As New CGenotypesInSamples
        Assert.True(same.ReadGENEPOPFile(WriteTemp("t", "A", "POP", "a, 0102", "b, 0102", "POP", "d, 0102", "e, 0102")))
        Assert.Equal(0.0, same.ThetaWCPairwise()(0, 1))
    End Sub

    <Fact>
    Public Sub HardyWeinbergTestFlagsHeterozygoteDeficiencyOnlyAndCountsTies()
        ' Locus B is monomorphic: every shuffle ties with the data, so p = 1.
        Dim path = WriteTemp("t", "A, B", "POP",
                             "a, 0101 0303", "b, 0101 0303", "c, 0101 0303", "d, 0101 0303", "e, 0101 0303",
                             "f, 0202 0303", "g, 0202 0303", "h, 0202 0303", "i, 0202 0303", "j, 0202 0303",
                             "POP",
                             "k, 0102 0303", "l, 0102 0303", "m, 0102 0303", "n, 0102 0303", "o, 0102 0303",
                             "p, 0102 0303", "q, 0102 0303", "r, 0102 0303", "s, 0102 0303", "t, 0102 0303")
        Dim s As New CGenotypesInSamples
        Assert.True(s.ReadGENEPOPFile(path))
        ' p is indexed (sample, locus). The first sample at A has only homozygotes, a deficiency,
        ' so p is small. The second has only heterozygotes, an excess, which a deficiency test
        ' does not flag.
        Dim p = s.HWTestPValuesRoussetRaymond(200)
        Assert.True(p(0, 0) < 0.05)
        Assert.True(p(1, 0) > 0.9)
        Assert.Equal(1.0, p(0, 1))
        Assert.Contains("NRandomizations = 200", s.HWTestResultsToString(200))

        Dim one As New CGenotypesInSample
        ' Index 1 selects the all-heterozygote second sample, so locus A gives a high p and the
        ' monomorphic locus B gives exactly 1.
        Assert.True(one.ReadDataFromGENEPOPFile_SinglePopulation(ReadGenepop(path), 1))
        Assert.True(one.HWTestPValuesRoussetRaymond(200)(0) > 0.9)
        Assert.Equal(1.0, one.HWTestPValuesRoussetRaymond(200)(1))
    End Sub

    ''' <summary>
    ''' This loads a GENEPOP file into the multi-sample reader so that single samples can be pulled
    ''' from it.
    ''' </summary>
    Private Function ReadGenepop(path As String) As CGENEPOPGenotypes
        Dim g As New CGENEPOPGenotypes
        g.ReadGENEPOPFile(path)
        Return g
    End Function
End Class
